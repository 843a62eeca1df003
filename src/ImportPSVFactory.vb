Imports System.IO
Imports FlarenetFramework
Public Class ImportPSVFactory

    Public Enum SimulatorType
        None
        Hysys
        Aplus
    End Enum

    ''' <summary>
    ''' Get ImportPSV Unit, include ImportAspenPlusPSV and ImportHysysPSV and the Object is assigned to the Ref variable ImpPsvObj
    ''' </summary>
    ''' <param name="strFileName">The file of simulator</param>
    ''' <param name="impPsvObj"> The variable that gets a supported import object</param>
    ''' <param name="addScenAction">The import wizard action with user input</param>
    ''' <remarks>
    ''' In function, determine which simulator type based on filename extension. If those are not HYSYS and APLUS, do nothing.
    ''' Otherwise, the simulator object in any type (except none) is new and assigned to the Ref variable ImpPsvObj.
    ''' </remarks>
    ''' 
    Public Shared Sub GetIImportPSV(ByVal strFileName As String, ByRef impPsvObj As IImportPSV, ByRef addScenAction As AddImportSetScenario)
        ' The incoming object is cleared before it is replaced, so the caller must pass an
        ' existing import object, not Nothing. Its temporary files and added PSVs are released
        ' here.
        Dim simType As SimulatorType = TypeBySimCase(strFileName)
        impPsvObj.Clear()
        impPsvObj.ClearTemporaryFiles()
        impPsvObj.ClearMyAddedFntPSVs()
        ' Reset first so that an unsupported extension leaves the caller holding Nothing.
        impPsvObj = Nothing

        ' Each call builds a fresh handler bound to the wizard action. A previous handler is
        ' never reused.
        Select Case simType
            Case SimulatorType.Hysys
                impPsvObj = New ImportHysysPSV(addScenAction)
            Case SimulatorType.Aplus
                impPsvObj = New ImportAspenPlusPSV(addScenAction)
            Case Else
                impPsvObj = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Determine the simulator Type based on the filename extension
    ''' </summary>
    ''' <param name="strFileName">Simulator filename</param>
    ''' <returns>a ENUM value represent simulator type, means None, Aspen Plus, HYSYS </returns>
    Public Shared Function TypeBySimCase(ByVal strFileName As String) As SimulatorType
        ' Extensions are compared in lower case, so "Case1.HSCZ" maps to Hysys. Any extension
        ' other than the five listed returns None.
        If Path.GetExtension(strFileName).ToLower.Equals(".hsc") Or Path.GetExtension(strFileName).ToLower.Equals(".hscz") Then
            Return SimulatorType.Hysys
        ElseIf (Path.GetExtension(strFileName).ToLower.Equals(".bkp") Or Path.GetExtension(strFileName).ToLower.Equals(".apw") Or Path.GetExtension(strFileName).ToLower.Equals(".apwz")) Then
            Return SimulatorType.Aplus
        Else
            Return SimulatorType.None
        End If
    End Function

    ''' <summary>
    ''' Determine the simulator Type based on the type of the import object
    ''' </summary>
    ''' <param name="ImpPsvObj">a Simulator object to be determined</param>
    ''' <returns>a ENUM value represent simulator type, means None, Aspen Plus, HYSYS </returns>
    Private Shared Function TypeByImportObject(ByVal ImpPsvObj As Object) As SimulatorType
        ' Matches the exact runtime type, so a class derived from either import type returns
        ' None.
        If ImpPsvObj Is Nothing Then
            Return SimulatorType.None
        ElseIf ImpPsvObj.GetType.Equals(GetType(ImportHysysPSV)) Then
            Return SimulatorType.Hysys
        ElseIf ImpPsvObj.GetType.Equals(GetType(ImportAspenPlusPSV)) Then
            Return SimulatorType.Aplus
        Else
            Return SimulatorType.None
        End If
    End Function
End Class
