' Wraps an InletPipe as an editable, bindable model. The constructor copies the pipe's values into
' string and enum fields, the UI edits them through properties that raise PropertyChanged, and
' WriteValueToFramework pushes them back by property name. Setting Material or UsePipeClass
' rebuilds the nominal diameter list, then the schedule list, then the internal diameter. Setting
' ND rebuilds the schedules and the diameter, and setting Schedule refreshes the diameter. The
' lists come from two PipeSizeInfo tables, picked by UsePipeClass, and from a dictionary of ND
' lists keyed by integer. ValidateData checks one edited field and returns its error text.
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports System.ComponentModel

''' <summary>
''' Holds editable copies of the pipe values, not live views, so the framework object changes only
''' when WriteValueToFramework runs.
''' </summary>
Public Class PipeSegment
    Implements INotifyPropertyChanged

#Region "Constructor"

    Private m_inletpipe As InletPipe = Nothing
    ''' <summary>
    ''' Size rows used when UsePipeClass is set; m_psInfo below is used otherwise.
    ''' </summary>
    Private m_pcInfo As IEnumerable(Of PipeSizeInfo) = Nothing
    Private m_psInfo As IEnumerable(Of PipeSizeInfo) = Nothing
    ''' <summary>
    ''' ND lists keyed 0 to 3 by material and pipe-class mode; RefreshNDSources picks the key.
    ''' </summary>
    Private m_ndDict As IDictionary(Of Integer, IEnumerable(Of String)) = Nothing
    Private _fittings As List(Of Fitting)
    Private m_isReliefValve As Boolean = False
    ''' <summary>
    ''' Fields are assigned directly rather than through the properties, so no setter cascades (ND,
    ''' schedule, ID resets) run during construction.
    ''' </summary>
    Public Sub New(ByRef inletpipe As InletPipe, pipeClassInfos As IEnumerable(Of PipeSizeInfo), pipeSizeInfos As IEnumerable(Of PipeSizeInfo), ndDict As IDictionary(Of Integer, IEnumerable(Of String)), Optional isReliefValve As Boolean = False)
        m_inletpipe = inletpipe
        m_psInfo = pipeSizeInfos
        m_pcInfo = pipeClassInfos
        m_ndDict = ndDict
        m_isReliefValve = isReliefValve

        _fittings = m_inletpipe.Fittings

        ' Numeric values are kept as strings so the edit boxes can hold text that ValidateData
        ' checks before it is written back.
        _pipeLength = m_inletpipe.Length.Value.ToString()
        _pipeEleChange = m_inletpipe.ElevationChange.Value.ToString()
        _pipeMaterial = m_inletpipe.Material
        _pipeRoughness = m_inletpipe.Roughness.Value.ToString
        _pipeSchedule = m_inletpipe.Schedule
        _pipeND = m_inletpipe.NominalDiameter
        ' The diameter is formatted with the configured Pipe/InternalDiameter format so it matches
        ' what ResetID produces later.
        _pipeID = GetFormattedIDString(m_inletpipe.InternalDiameter.Value)
        _usePipeClass = m_inletpipe.UsePipeClass

        _pipeK2 = m_inletpipe.KMultiply.Value.ToString()
        _pipeK1 = m_inletpipe.KOffset.Value.ToString()

        ' Sizeable is copied only for relief valves; otherwise the field keeps its enum default.
        If isReliefValve Then
            _pipesizeable = m_inletpipe.Sizeable
        End If
        ' Must follow the field copies above, because both lists are filtered by the current
        ' material, ND and pipe-class mode.
        GenerateScheduleSourceProvider()
        GenerateNDSourceProvider()
    End Sub

    ''' <summary>
    ''' Each edited field is written back by framework property name, with the string values passed
    ''' as they stand; the edit model itself is left unchanged.
    ''' </summary>
    Public Sub WriteValueToFramework()
        With m_inletpipe
            .SetPropertyValue("Length", _pipeLength)
            ' Fittings are written from the pipe's own list; the _fittings copy is not used here.
            .SetPropertyValue("Fittings", m_inletpipe.Fittings)
            .SetPropertyValue("ElevationChange", _pipeEleChange)
            .SetPropertyValue("Material", _pipeMaterial)
            .SetPropertyValue("Roughness", _pipeRoughness)
            .SetPropertyValue("NominalDiameter", _pipeND)
            .SetPropertyValue("Schedule", _pipeSchedule)
            .SetPropertyValue("InternalDiameter", _pipeID)
            .SetPropertyValue("UsePipeClass", _usePipeClass)
            .SetPropertyValue("KOffset", _pipeK1)
            .SetPropertyValue("KMultiply", _pipeK2)
            ' Sizeable is written back only in relief-valve mode, matching the constructor.
            If m_isReliefValve Then
                .SetPropertyValue("Sizeable", _pipesizeable)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Refreshes the fields from the pipe without raising PropertyChanged and without rebuilding
    ''' the ND or schedule lists, so bindings show the new values only after some later
    ''' notification.
    ''' </summary>
    Public Sub ReadValueFromFramework()
        _fittings = m_inletpipe.Fittings
        _pipeLength = m_inletpipe.Length.ToString
        _pipeEleChange = m_inletpipe.ElevationChange.ToString
        _pipeMaterial = m_inletpipe.Material
        _pipeRoughness = m_inletpipe.Roughness.ToString
        _pipeSchedule = m_inletpipe.Schedule
        _pipeND = m_inletpipe.NominalDiameter
        _pipeID = GetFormattedIDString(m_inletpipe.InternalDiameter.Value)
        _usePipeClass = m_inletpipe.UsePipeClass

        _pipeK2 = m_inletpipe.KMultiply.ToString
        _pipeK1 = m_inletpipe.KOffset.ToString

        ' Unlike the constructor, this reads Sizeable whatever the relief-valve flag.
        _pipesizeable = m_inletpipe.Sizeable
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property InletPipe As InletPipe
        Get
            Return m_inletpipe
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_inletpipe.Name
        End Get

    End Property

    Private _pipeLength As String
    Public Property Length As String
        Get
            Return _pipeLength
        End Get
        Set(value As String)
            _pipeLength = value
            NotifyPropertyChanged("Length")
        End Set
    End Property

    Private _pipeEleChange As String
    Public Property EleChange As String
        Get
            Return _pipeEleChange
        End Get
        Set(value As String)
            _pipeEleChange = value
            NotifyPropertyChanged("EleChange")
        End Set
    End Property

    Private _pipeMaterial As en_Material
    Public Property Material As en_Material
        Get
            Return _pipeMaterial
        End Get
        Set(value As en_Material)
            ' The equality check keeps a rebind of the same value from resetting ND, schedule and
            ' ID.
            If _pipeMaterial <> value Then
                _pipeMaterial = value
                ' The lists and ID are rebuilt before Material's own notification is raised.
                RefreshAllPipeProperties()
                NotifyPropertyChanged("Material")
            End If
        End Set
    End Property

    Private _pipeRoughness As String
    Public Property Roughness As String
        Get
            Return _pipeRoughness
        End Get
        Set(value As String)
            _pipeRoughness = value
            NotifyPropertyChanged("Roughness")
        End Set
    End Property

    Private _pipeSchedule As String
    Public Property Schedule As String
        Get
            Return _pipeSchedule
        End Get
        Set(value As String)
            ' Only a real change refreshes the ID, so a manually typed ID survives re-setting the
            ' same schedule.
            If _pipeSchedule <> value Then
                _pipeSchedule = value
                NotifyPropertyChanged("Schedule")
                ' Runs after the notification, using the already-stored schedule.
                ResetID()
            End If
        End Set
    End Property

    Private _pipeND As String
    Public Property ND As String
        Get
            Return _pipeND
        End Get
        Set(value As String)
            If _pipeND <> value Then
                _pipeND = value
                NotifyPropertyChanged("ND")
                ' The schedule list depends on ND, so it is rebuilt and the schedule possibly
                ' replaced before the ID lookup. Replacing the schedule calls ResetID once more
                ' through the Schedule setter.
                ResetSchedules()
                ResetID()
            End If
        End Set
    End Property

    Private _pipeID As String
    Public Property ID As String
        Get
            Return _pipeID
        End Get
        Set(value As String)
            _pipeID = value
            NotifyPropertyChanged("ID")
        End Set
    End Property

    Private _usePipeClass As en_YesNo
    Public Property UsePipeClass As en_YesNo
        Get
            Return _usePipeClass
        End Get
        Set(value As en_YesNo)
            ' A mode switch changes which size table and ND key apply, so every dependent value is
            ' rebuilt.
            If _usePipeClass <> value Then
                _usePipeClass = value
                RefreshAllPipeProperties()
                NotifyPropertyChanged("UsePipeClass")
            End If
        End Set
    End Property

    Private _pipesizeable As en_YesNo
    Public Property Sizeable As en_YesNo
        Get
            Return _pipesizeable
        End Get
        Set(value As en_YesNo)
            _pipesizeable = value
            NotifyPropertyChanged("Sizeable")
        End Set
    End Property

    Private _pipeK1 As String
    Public Property K1 As String
        Get
            Return _pipeK1
        End Get
        Set(value As String)
            _pipeK1 = value
            NotifyPropertyChanged("K1")
        End Set

    End Property

    Private _pipeK2 As String
    Public Property K2 As String
        Get
            Return _pipeK2
        End Get
        Set(value As String)
            _pipeK2 = value
            NotifyPropertyChanged("K2")
        End Set
    End Property

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Keeps the current schedule if the new list still offers it; otherwise selects the first
    ''' entry through the Schedule setter, which also notifies and refreshes the ID. First() throws
    ''' if the rebuilt list is empty.
    ''' </summary>
    Private Sub ResetSchedules()
        GenerateScheduleSourceProvider()
        If Not ScheduleSource.Contains(_pipeSchedule) Then
            Me.Schedule = ScheduleSource.First()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ResetSchedules for ND. Going through the ND setter cascades into
    ''' ResetSchedules and ResetID when the value changes.
    ''' </summary>
    Private Sub ResetND()
        GenerateNDSourceProvider()
        If Not NDSource.Contains(Me.ND) Then
            Me.ND = NDSource.First()
        End If
    End Sub

    Private m_schSource As IEnumerable(Of String)
    ''' <summary>
    ''' Items for the schedule choice. Setting it raises PropertyChanged so a bound list reloads.
    ''' </summary>
    Public Property ScheduleSource As IEnumerable(Of String)
        Get
            Return m_schSource
        End Get
        Set(value As IEnumerable(Of String))
            m_schSource = value
            NotifyPropertyChanged("ScheduleSource")
        End Set
    End Property

    Private m_ndSource As IEnumerable(Of String)
    Public Property NDSource As IEnumerable(Of String)
        Get
            Return m_ndSource
        End Get
        Set(value As IEnumerable(Of String))
            m_ndSource = value
            NotifyPropertyChanged("NDSource")
        End Set
    End Property

    ''' <summary>
    ''' Finds the first row whose material, schedule and nominal diameter all match in the active
    ''' table. With no match the ID keeps its current value. For example, with Steel, a stored
    ''' schedule and ND with a matching row, that row's diameter replaces ID; if no row matches, a
    ''' user-entered ID stays.
    ''' </summary>
    Private Sub ResetID()
        Dim psinfo As PipeSizeInfo = Nothing
        ' The enum is tested as a Boolean, so any non-zero UsePipeClass value selects the
        ' pipe-class table.
        If _usePipeClass Then
            psinfo = (From p In m_pcInfo Where p.Material = _pipeMaterial AndAlso p.Schedule = _pipeSchedule AndAlso p.Nominal = _pipeND).FirstOrDefault()
        Else
            psinfo = (From p In m_psInfo Where p.Material = _pipeMaterial AndAlso p.Schedule = _pipeSchedule AndAlso p.Nominal = _pipeND).FirstOrDefault()
        End If

        If psinfo IsNot Nothing Then
            Me.ID = GetFormattedIDString(psinfo.InternalDiameter.Value)
        End If
    End Sub

    ''' <summary>
    ''' Builds a composite format such as "{0:F3}" from the configured format string; with F3, 2.5
    ''' becomes "2.500" in the current culture.
    ''' </summary>
    Private Function GetFormattedIDString(orignalvalue As Double) As String
        Return String.Format("{0:" & XmlUtility.GetFormat("Pipe", "InternalDiameter") & "}", orignalvalue)
    End Function

    Private Sub GenerateScheduleSourceProvider()
        Me.ScheduleSource = RefreshScheduleSources()
    End Sub

    Private Sub GenerateNDSourceProvider()
        Me.NDSource = RefreshNDSources()
    End Sub

    ''' <summary>
    ''' Lists the schedules offered for the current material and ND in the active table, with
    ''' duplicates kept as they appear.
    ''' </summary>
    Private Function RefreshScheduleSources() As IEnumerable(Of String)
        If _usePipeClass Then
            ' This branch returns an unmaterialised query. Its lambda reads the fields through Me,
            ' so each enumeration uses the material and ND current at that moment.
            Return (From p In m_pcInfo Where p.Material = _pipeMaterial AndAlso p.Nominal = _pipeND Select p.Schedule)
        Else
            ' In plain-size mode an ND of "-" yields a one-item list holding "-", so
            ' ResetSchedules has an entry to select.
            If _pipeND = "-" Then

                Dim fallbacksource As New List(Of String)
                fallbacksource.Add("-")
                Return fallbacksource
            End If

            ' ToList fixes the result at call time, unlike the pipe-class branch.
            Return (From p In m_psInfo Where p.Material = _pipeMaterial AndAlso p.Nominal = _pipeND Select p.Schedule).ToList()

        End If

    End Function

    ''' <summary>
    ''' Picks the ND list key: no pipe class gives Cast_Iron 0 and Steel 1; pipe class gives
    ''' Cast_Iron 2 and Steel 3. Any other material leaves key at its default 0.
    ''' </summary>
    Private Function RefreshNDSources() As IEnumerable(Of String)
        Dim key As Integer
        If _usePipeClass Then
            If _pipeMaterial = en_Material.Cast_Iron Then
                key = 2
            ElseIf _pipeMaterial = en_Material.Steel Then
                key = 3
            End If
        Else
            If _pipeMaterial = en_Material.Cast_Iron Then
                key = 0
            ElseIf _pipeMaterial = en_Material.Steel Then
                key = 1
            End If

        End If

        Return m_ndDict(key).ToList()
    End Function

    ''' <summary>
    ''' The order matters: ND is settled first because the schedule list filters on it, and the ID
    ''' lookup needs all three values.
    ''' </summary>
    Private Sub RefreshAllPipeProperties()
        ResetND()
        ResetSchedules()
        ResetID()
    End Sub

#End Region

#Region "Implement INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter and list refresh in this class reports through this one method.
    ''' </summary>
    Private Sub NotifyPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region

    ''' <summary>
    ''' Returns an empty string when the value is acceptable. It first applies InletPipe.Validate,
    ''' then a range rule on the parsed value. It never stores the new value; on failure it
    ''' re-raises the property's change with its stored value so the bound editor shows it again.
    ''' </summary>
    Public Function ValidateData(prop As String, value As String) As String
        Dim errorMessage As String = String.Empty
        Select Case prop
            Case "Length"
                errorMessage = InletPipe.Validate("Length", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim lengthValue As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    Dim eleValue As Double = Double.Parse(EleChange, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    ' Length must be non-negative and at least the magnitude of the elevation
                    ' change. For example, length 10 with elevation change -12 fails, because 10 <
                    ' |-12| = 12.
                    If lengthValue < 0 Or lengthValue < Math.Abs(eleValue) Then
                        errorMessage = "Invalid Length"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    ' Assigning the stored value back is what raises PropertyChanged and restores
                    ' the editor text.
                    Me.Length = _pipeLength
                End If
            Case "EleChange"
                errorMessage = InletPipe.Validate("ElevationChange", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim lengthValue As Double = Double.Parse(Length, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    Dim eleValue As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    ' Same rule as for Length, now with the stored length and the new elevation
                    ' change.
                    If lengthValue < 0 Or lengthValue < Math.Abs(eleValue) Then
                        errorMessage = "Invalid Elevation Change"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    Me.EleChange = _pipeEleChange
                End If
            Case "Roughness"
                errorMessage = InletPipe.Validate("Roughness", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim roughnessvalue As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    ' Roughness, K1, K2 and ID each only need the parsed value to be zero or more,
                    ' once InletPipe.Validate has passed.
                    If roughnessvalue < 0 Then
                        errorMessage = "Invalid Roughness"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    Me.Roughness = _pipeRoughness
                End If
            Case "K1"
                errorMessage = InletPipe.Validate("KOffset", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim k1value As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    If (k1value < 0) Then
                        errorMessage = "Invalid K1"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    Me.K1 = _pipeK1
                End If
            Case "K2"
                errorMessage = InletPipe.Validate("KMultiply", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim k2value As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    If (k2value < 0) Then
                        errorMessage = "Invalid K2"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    Me.K2 = _pipeK2
                End If
            Case "ID"
                errorMessage = InletPipe.Validate("InternalDiameter", value, 0)
                If String.IsNullOrEmpty(errorMessage) Then
                    Dim idValue As Double = Double.Parse(value, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
                    If (idValue < 0) Then
                        errorMessage = "Invalid ID"
                    End If
                End If
                If Not String.IsNullOrEmpty(errorMessage) Then
                    Me.ID = _pipeID
                End If
        End Select

        Return errorMessage
    End Function

End Class
