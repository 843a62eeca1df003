Imports System.Convert
Imports System.Text
Imports System.Windows.Controls
Imports FlarenetFramework
Imports FnetResources
Imports System.Windows

Public Class PasswordEditor

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    Private Shared Function EncodeToBase64(original As String) As String
        Return ToBase64String(Encoding.Default.GetBytes(original))
    End Function

    Private Shared Function DecodeFromBase64(encryptedString As String) As String
        Return Encoding.Default.GetString(FromBase64String(encryptedString))
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: the old password first, then the confirmation match, then
    ''' whether the new password is empty. Each failing check shows its message and stops before
    ''' anything is written.
    ''' </summary>
    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click

        Dim oldPwd As String = UltraTextEditorOldPassword.Password
        Dim newPwd As String = UltraTextEditorNewPassword.Password

        Dim decryptedString As String
        Dim encodedString As String = XmlUtility.GetAppConfigurationValue("AccessPassword")
        decryptedString = String.Empty

        ' Because Or is used, the old password is checked unless both the stored value and the
        ' typed old password are empty. For example, with nothing stored and "abc" typed, the
        ' decoded value is empty, so it fails as a wrong old password. With a stored value and
        ' nothing typed, the "required" message is shown instead.
        If Not (String.IsNullOrEmpty(encodedString)) Or Not (String.IsNullOrEmpty(oldPwd)) Then
            decryptedString = DecodeFromBase64(encodedString)
            If String.Compare(decryptedString, oldPwd, False) <> 0 Then
                If oldPwd.Length = 0 Then
                    System.Windows.MessageBox.Show(ResourcesMessage.Message_Old_PSW_Required)
                Else
                    System.Windows.MessageBox.Show(ResourcesMessage.Message_Wrong_Old_PSW)
                End If
                Return
            End If
        End If

        If Not UltraTextEditorNewPassword.Password.Equals(UltraTextEditorConfirmNewPassword.Password) Then
            System.Windows.MessageBox.Show(ResourcesMessage.Message_Confirm_New_PSW)
        ElseIf UltraTextEditorNewPassword.Password.Length = 0 Then
            If decryptedString.Length = 0 Then
                System.Windows.MessageBox.Show(ResourcesMessage.Message_New_PSW_Required)
                Return
            End If
            If MessageBox.Show(ResourcesMessage.Message_Clear_PSW_Confirmation, ResourcesMessage.Message_ClearPSW_Caption, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ExecuteSetPassword(oldPwd, newPwd)
                Return
            End If
        Else
            ExecuteSetPassword(oldPwd, newPwd)
        End If
    End Sub

    ''' <summary>
    ''' A non-empty new password is stored Base64-encoded with IsDatabasePasswordConfirmed set to
    ''' "False". An empty one blanks AccessPassword and sets the flag to "True". In both cases the
    ''' window closes after the success message.
    ''' </summary>
    Private Sub ExecuteSetPassword(oldpwd As String, newpwd As String)
        If Not String.IsNullOrEmpty(newpwd) Then
            Dim encodedPwd = EncodeToBase64(newpwd)

            XmlUtility.SetAppConfigurationValue("AccessPassword", encodedPwd)
            XmlUtility.SetAppConfigurationValue("IsDatabasePasswordConfirmed", "False")
        Else
            ' clear preferences
            XmlUtility.SetAppConfigurationValue("AccessPassword", "")
            XmlUtility.SetAppConfigurationValue("IsDatabasePasswordConfirmed", "True")
        End If

        MessageBox.Show(ResourcesMessage.Message_Set_PSW_Success)
        Close()
    End Sub

End Class
