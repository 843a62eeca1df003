' Base dialog for import windows. It holds the importer that derived dialogs create and re-raises
' the importer's callbacks as its own events, so the owning window subscribes to the dialog.
' ImportSourceData and ImportCancel are empty here, and derived dialogs override them.
Imports System.Windows
Imports FlarenetFramework

Public Class ImportSourcesBase
    Inherits DialogBase

    Protected importSources As FlarenetFramework.ImportSourcesBase

    Public Event AddUOToPFD(type As Integer, valveName As String)
    Public Event DeleteUOFromPFD(uo As UnitOperationBase)
    Public Event UpdateStatus()
    Public Event UpdateUOFromImportEvent(sender As Object, nodes As List(Of FlarenetFramework.UnitOperationBase))
    ''' <summary>
    ''' Because result is ByRef, a handler's answer flows back through the relay to the importer
    ''' that asked.
    ''' </summary>
    Public Event UnrecognizedPureComponent(owner As Window, compName As String, ByRef result As Boolean)

    Public Sub AddUOToPFDImport(ByVal sType As Integer, ByVal valveName As String)
        RaiseEvent AddUOToPFD(sType, valveName)
    End Sub

    Public Sub DeleteUOFromPFDImported(ByVal uo As UnitOperationBase)
        RaiseEvent DeleteUOFromPFD(uo)
    End Sub

    Public Sub RaiseUpdateStatusEvent()
        RaiseEvent UpdateStatus()
    End Sub

    Public Sub UpdateUOFromImport(sender As Object, nodes As List(Of FlarenetFramework.UnitOperationBase))
        RaiseEvent UpdateUOFromImportEvent(sender, nodes)
    End Sub

    ''' <summary>
    ''' Passes this dialog as the owner, so handlers can parent any prompt to it.
    ''' </summary>
    Public Sub RaiseUnrecognizedPureComponentEvent(compName As String, ByRef result As Boolean)
        RaiseEvent UnrecognizedPureComponent(Me, compName, result)
    End Sub

    Public Overridable Sub ImportSourceData()
    End Sub

    Public Overridable Sub ImportCancel()

    End Sub

End Class
