' Carries the mapping item shown by the confirmation dialog and the choice it records; the result
' stays NotSet if the window closes without a button press.
Imports System.Windows
Imports BelneLia.Visualisation.CommonShell

''' <summary>
''' View model for the AutoMapConfirmMessageBox dialog.
''' </summary>
Public Class AutoMapConfirmMessageBoxViewModel
   Public Property confirmMessageBoxResult As ConfirmMessageBoxResult = ConfirmMessageBoxResult.NotSet

   Public Property MappingItemToUpdate_Current As MappingItemToUpdate

   Public Sub New(item As MappingItemToUpdate)
      MappingItemToUpdate_Current = item
   End Sub

End Class
