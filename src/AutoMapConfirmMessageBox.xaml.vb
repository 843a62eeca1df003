' Confirmation dialog whose four buttons each write their choice into the shared view model and
' then close the window, so the caller reads the answer from that view model afterward.
Imports System.Windows
Imports BelneLia.Visualisation.CommonShell

Public Class AutoMapConfirmMessageBox
   Private ViewModel As AutoMapConfirmMessageBoxViewModel = Nothing

   Private Sub btn_Yes_Click(sender As Object, e As RoutedEventArgs)
      ViewModel.confirmMessageBoxResult = ConfirmMessageBoxResult.Yes

      Me.Close()
   End Sub

   Private Sub btn_YesToAll_Click(sender As Object, e As RoutedEventArgs)
      ViewModel.confirmMessageBoxResult = ConfirmMessageBoxResult.YesToAll

      Me.Close()
   End Sub

   Private Sub btn_No_Click(sender As Object, e As RoutedEventArgs)
      ViewModel.confirmMessageBoxResult = ConfirmMessageBoxResult.No

      Me.Close()
   End Sub

   Private Sub btn_NoToAll_Click(sender As Object, e As RoutedEventArgs)
      ViewModel.confirmMessageBoxResult = ConfirmMessageBoxResult.NoToAll

      Me.Close()
   End Sub

   Public Sub New(ByRef vm As AutoMapConfirmMessageBoxViewModel)
      MyBase.New
      ' This call is required by the designer.
      InitializeComponent()
      ' Add any initialization after the InitializeComponent() call.

      ViewModel = vm

      Me.DataContext = vm

      ' Fills the message with three name fields of the current mapping item, in the order the
      ' resource format string's placeholders expect.
      Me.tb_info.Text = String.Format(FnetResources.ResourcesXaml.Label_MappingConfirmInfo, vm.MappingItemToUpdate_Current.fntScenName, vm.MappingItemToUpdate_Current.HysysPSVName, vm.MappingItemToUpdate_Current.HysysScenarioName)
   End Sub

   ''' <summary>
   ''' Lets the user drag the window by pressing anywhere on it.
   ''' </summary>
   Private Sub Window_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
      Me.DragMove()
   End Sub
End Class
