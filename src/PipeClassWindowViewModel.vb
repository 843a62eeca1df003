Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FnetUtilities

''' <summary>
''' View model for choosing a schedule per nominal pipe size and material. The rows are built once
''' from the given list, preset from its pipe class entries, and written back to it on OK.
''' </summary>
Public Class PipeClassWindowViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each material maps to rows of (nominal size, selectable schedules, chosen schedule). The
    ''' schedule list starts with the not-used option, and the chosen schedule starts as not-used.
    ''' ItemsSource shows the selected material's rows, while OnOKClicked walks every material.
    ''' </summary>
    Private _ItemsSourceDict As IDictionary(Of en_Material, IList(Of Triad(Of String, IList(Of String), String))) = New Dictionary(Of en_Material, IList(Of Triad(Of String, IList(Of String), String)))
    Private _PipeSizeList As PipeSizeList

    ''' <summary>
    ''' The dictionary must be filled before SetScheduleValues and the ItemsSource lookup run.
    ''' ItemsSource is assigned explicitly because the SelectedMaterial setter does nothing when the
    ''' value is unchanged.
    ''' </summary>
    Public Sub New(pipeSizeList As PipeSizeList)
        If pipeSizeList Is Nothing OrElse pipeSizeList.AllPipeSizes Is Nothing Then Throw New ArgumentNullException("pipeSizeList")
        _PipeSizeList = pipeSizeList
        PopulateDisplayPipesList(pipeSizeList.AllPipeSizes)
        SetScheduleValues(pipeSizeList.PipeClassList)
        SelectedMaterial = en_Material.CarbonSteel
        ItemsSource = _ItemsSourceDict.Item(SelectedMaterial)
    End Sub

#Region " Properties "

    Private _ItemsSource As IList(Of Triad(Of String, IList(Of String), String))
    Public Property ItemsSource As IList(Of Triad(Of String, IList(Of String), String))
        Get
            Return _ItemsSource
        End Get
        Private Set(value As IList(Of Triad(Of String, IList(Of String), String)))
            ' This compares references, so the notification fires only when a different list
            ' instance is assigned.
            If value IsNot _ItemsSource Then
                _ItemsSource = value
                NotifyPropertyChanged("ItemsSource")
            End If
        End Set
    End Property

    Private _SelectedMaterial As en_Material
    Public Property SelectedMaterial As en_Material
        Get
            Return _SelectedMaterial
        End Get
        Set(value As en_Material)
            If value <> _SelectedMaterial Then
                _SelectedMaterial = value
                ' Item throws for a missing key. Every value of en_Material is added in
                ' PopulateDisplayPipesList, so any defined material resolves, even one with no
                ' pipes (an empty list).
                ItemsSource = _ItemsSourceDict.Item(value)
                NotifyPropertyChanged("SelectedMaterial")
            End If
        End Set
    End Property

    Public Event CloseWindowRequest()

#Region " Commands "

    Private _OKCommand As ICommand
    Public ReadOnly Property OKCommand As ICommand
        Get
            ' The command is created lazily on first access, and the same instance is returned
            ' afterwards.
            If _OKCommand Is Nothing Then _OKCommand = New RelayCommand(AddressOf OnOKClicked)
            Return _OKCommand
        End Get
    End Property

    Private _CancelCommand As ICommand

#End Region ' Commands

#End Region ' Properties

#Region " Helper classes "

    Public Class Triad(Of TKey, TValue1, TValue2)
        Implements INotifyPropertyChanged

        Public Sub New(key As TKey, value1 As TValue1, value2 As TValue2)
            Me.Key = key
            Me.Value1 = value1
            Me.Value2 = value2
        End Sub

#Region " Properties "

        Private _Key As TKey
        Public Property Key As TKey
            Get
                Return _Key
            End Get
            Set(value As TKey)
                ' The shared Object.Equals handles Nothing on either side, so setting Nothing over
                ' Nothing raises no notification.
                If Not Equals(value, _Key) Then
                    _Key = value
                    NotifyPropertyChanged("Key")
                End If
            End Set
        End Property

        Private _Value1 As TValue1
        Public Property Value1 As TValue1
            Get
                Return _Value1
            End Get
            Set(value As TValue1)
                If Not Equals(value, _Value1) Then
                    _Value1 = value
                    NotifyPropertyChanged("Value1")
                End If
            End Set
        End Property

        Private _Value2 As TValue2
        Public Property Value2 As TValue2
            Get
                Return _Value2
            End Get
            Set(value As TValue2)
                If Not Equals(value, _Value2) Then
                    _Value2 = value
                    NotifyPropertyChanged("Value2")
                End If
            End Set
        End Property

#End Region ' Properties

#Region "Property Support"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

    End Class

#End Region ' Helper classes

#Region "Helper methods"

    Private Sub PopulateDisplayPipesList(pipeSizeInfos As IList(Of PipeSizeInfo))
        ' Find all the values in the Material enumeration and populate the (Material: PipeSizeInfo List) dictionary
        For Each material As en_Material In System.Enum.GetValues(GetType(en_Material)).Cast(Of en_Material)().Distinct()
            Dim p As en_Material = material
            ' Get just the PipeSizeInfo in the given list that are of this Material
            Dim list = pipeSizeInfos.Where(Function(p1) p1.Material = p).ToLookup(Function(p1) p1.Nominal, Function(p1) p1.Schedule)
            ' Create an object with the values needed for the display, sorted by Nominal
            Dim pipesByNominalAndSchedule = list.Select(Function(p1) New Triad(Of String, IList(Of String), String)(p1.Key, p1.ToList, FnetResources.Resources.Option_NotUsed)).OrderBy(Function(p1) p1.Key, New NominalComparer).ToList
            ' Since we insert the "unused" value at the start we have to do it after sorting it or else that value, even if at the start of the list, will be last.
            For Each pipe In pipesByNominalAndSchedule
                pipe.Value1.Insert(0, FnetResources.Resources.Option_NotUsed)
            Next
            _ItemsSourceDict.Add(p, pipesByNominalAndSchedule)
        Next
    End Sub

    ''' <summary>
    ''' Keys pair a nominal size with a material. Value2 is set only when the stored schedule is one
    ''' of the row's options. Otherwise the row keeps not-used.
    ''' </summary>
    Private Sub SetScheduleValues(dict As IDictionary(Of KeyValuePair(Of String, FlarenetFramework.Common.en_Material), PipeSizeInfo))
        If dict Is Nothing Then Exit Sub

        For Each material In _ItemsSourceDict.Keys
            For Each triad In _ItemsSourceDict.Item(material)
                Dim key As KeyValuePair(Of String, en_Material) = New KeyValuePair(Of String, en_Material)(triad.Key, material)
                If dict.ContainsKey(key) Then
                    Dim dictValue As PipeSizeInfo = dict.Item(key)
                    If dictValue IsNot Nothing Then
                        Dim schedule As String = dictValue.Schedule
                        If triad.Value1.Contains(schedule) Then triad.Value2 = schedule
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Every row of every material is written back, including rows still set to not-used, and not
    ''' only the rows of the material being shown.
    ''' </summary>
    Private Sub OnOKClicked()
        For Each material In _ItemsSourceDict.Keys
            For Each triad In _ItemsSourceDict.Item(material)
                _PipeSizeList.SetPipeSizeSchedule(triad.Key, material, triad.Value2)
            Next
        Next
        RaiseCloseWindowRequest()
    End Sub

    Private Sub RaiseCloseWindowRequest()
        RaiseEvent CloseWindowRequest()
    End Sub

#Region "Property Support"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#End Region

    Private Class NominalComparer
        Implements IComparer(Of String)

        ''' <summary>
        ''' Values that both map to negative infinity compare equal. Since OrderBy is a stable sort,
        ''' such nominal sizes keep their lookup order, at the start of the list.
        ''' </summary>
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim xValue As Double = GetDoubleValue(x)
            Dim yValue As Double = GetDoubleValue(y)
            If xValue < yValue Then
                Return -1
            ElseIf xValue = yValue Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Only the text before the first space is parsed, using invariant culture with just a
        ''' decimal point allowed. For example, "1.5 in" gives 1.5. Null or empty text, "1/2", "-1"
        ''' and text with a leading space, whose first split part is empty, all give negative
        ''' infinity.
        ''' </summary>
        Private Function GetDoubleValue(s As String) As Double
            If String.IsNullOrEmpty(s) Then Return Double.NegativeInfinity
            Dim result As Double
            Return CType(IIf(
                         Double.TryParse(s.Split({" "c}).FirstOrDefault, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, result),
                         result,
                         Double.NegativeInfinity), Double)
        End Function

    End Class

End Class
