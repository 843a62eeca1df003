' STUB: stand-in for the Infragistics WinForms printing controls (Infragistics.Win.Printing), over WinForms' own printing.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Infragistics.Win.Printing

    ''' <summary>
    ''' The document to print or preview: WinForms' PrintDocument, which raises BeginPrint and PrintPage.
    ''' </summary>
    Public Class UltraPrintDocument
        Inherits System.Drawing.Printing.PrintDocument
    End Class

    ''' <summary>
    ''' Raised before the preview shows its page setup dialog; Cancel keeps the preview from showing it.
    ''' </summary>
    Public Class PageSetupDialogDisplayingEventArgs
        Inherits CancelEventArgs

        Public Sub New(dialog As PageSetupDialog)
            Me.Dialog = dialog
        End Sub

        Public ReadOnly Property Dialog As PageSetupDialog
    End Class

    ''' <summary>
    ''' WinForms' print preview with a toolbar of its own: "Page Setup..." raises PageSetupDialogDisplaying
    ''' and then, unless cancelled, shows the page setup; "Print..." (shown by PrintDialogButtonVisible)
    ''' lets the user pick a printer and prints the document.
    ''' </summary>
    Public Class UltraPrintPreviewDialog
        Inherits PrintPreviewDialog

        Private ReadOnly m_PrintButton As New ToolStripButton("Print...")

        Public Event PageSetupDialogDisplaying As EventHandler(Of PageSetupDialogDisplayingEventArgs)

        Public Sub New()
            Dim bar As New ToolStrip()
            bar.Items.Add("Page Setup...", Nothing, AddressOf PageSetup_Click)
            AddHandler m_PrintButton.Click, AddressOf Print_Click
            m_PrintButton.Available = False
            bar.Items.Add(m_PrintButton)
            Controls.Add(bar)
        End Sub

        Public Property PrintDialogButtonVisible As Boolean
            Get
                Return m_PrintButton.Available
            End Get
            Set(value As Boolean)
                m_PrintButton.Available = value
            End Set
        End Property

        Private Sub PageSetup_Click(sender As Object, e As EventArgs)
            Using dlg As New PageSetupDialog()
                dlg.Document = Document
                Dim args As New PageSetupDialogDisplayingEventArgs(dlg)
                RaiseEvent PageSetupDialogDisplaying(Me, args)
                If Not args.Cancel AndAlso dlg.ShowDialog(Me) = DialogResult.OK Then PrintPreviewControl.InvalidatePreview()
            End Using
        End Sub

        Private Sub Print_Click(sender As Object, e As EventArgs)
            Using dlg As New PrintDialog()
                dlg.Document = Document
                If dlg.ShowDialog(Me) = DialogResult.OK Then Document.Print()
            End Using
        End Sub
    End Class

End Namespace
