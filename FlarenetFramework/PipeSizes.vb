Namespace FlarenetFramework

    ''' <summary>One size of the schedule table: material, nominal size and schedule, with inside diameter and wall (mm).</summary>
    Public Class PipeSizeInfo

        Public Sub New(material As en_Material, nominal As String, schedule As String, internalDiameter As Double, thickness As Double, pipeClass As String)
            Me.Material = material
            Me.Nominal = nominal
            Me.Schedule = schedule
            Me.InternalDiameter = New DoubleSimVar("InternalDiameter", en_UnitEnum.SmallLength, internalDiameter)
            Me.Thickness = New DoubleSimVar("Thickness", en_UnitEnum.SmallLength, thickness)
            Me.PipeClass = pipeClass
        End Sub

        Public ReadOnly Property Material As en_Material
        ''' <summary>The nominal size text, e.g. "12 inch".</summary>
        Public ReadOnly Property Nominal As String
        Public ReadOnly Property Schedule As String
        Public ReadOnly Property InternalDiameter As DoubleSimVar
        Public ReadOnly Property Thickness As DoubleSimVar
        ''' <summary>The name of the pipe class ("150#") for an entry of the class list; "" otherwise.</summary>
        Public ReadOnly Property PipeClass As String

    End Class

    ''' <summary>
    ''' The case's pipe sizes: every size of the schedule table (DataServices), and the pipe
    ''' class, which gives per material the one schedule used for each nominal size. The class
    ''' starts with the schedules the table marks.
    ''' </summary>
    Public Class PipeSizeList

        Private Shared m_Tables As PipeSizeList
        ''' <summary>Material → the name of its pipe class.</summary>
        Private ReadOnly m_ClassNames As New Dictionary(Of en_Material, String)

        Public Sub New()
            Dim classSizes As New List(Of PipeSizeInfo)
            For Each table As DataTable In DataServices.PipeDataService.GetScheduleDataset().Tables
                Dim material = DirectCast([Enum].Parse(GetType(en_Material), table.TableName), en_Material)
                For Each row As DataRow In table.Rows
                    Dim size As New PipeSizeInfo(material, CStr(row("Nominal")), CStr(row("Schedule")), CDbl(row("InternalDiameter")), CDbl(row("WallThickness")), String.Empty)
                    AllPipeSizes.Add(size)
                    If CStr(row("PipeClass")) <> String.Empty Then
                        m_ClassNames(material) = CStr(row("PipeClass"))
                        classSizes.Add(size)
                    End If
                Next
            Next
            For Each size In classSizes
                SetPipeSizeSchedule(size.Nominal, size.Material, size.Schedule)
            Next
        End Sub

        Public ReadOnly Property AllPipeSizes As New List(Of PipeSizeInfo)
        ''' <summary>(nominal, material) → the class's size; a nominal size the class does not use has no entry.</summary>
        Public ReadOnly Property PipeClassList As New Dictionary(Of KeyValuePair(Of String, en_Material), PipeSizeInfo)

        ''' <summary>
        ''' Makes the class use schedule for that nominal size and material. A schedule the
        ''' table does not hold for the size (the "not used" text) takes the size out of the class.
        ''' </summary>
        Public Sub SetPipeSizeSchedule(nominal As String, material As en_Material, schedule As String)
            Dim key As New KeyValuePair(Of String, en_Material)(nominal, material)
            Dim size = AllPipeSizes.Find(Function(p) p.Material = material AndAlso p.Nominal = nominal AndAlso p.Schedule = schedule)
            If size Is Nothing Then
                PipeClassList.Remove(key)
            Else
                Dim className As String = String.Empty
                m_ClassNames.TryGetValue(material, className)
                PipeClassList(key) = New PipeSizeInfo(material, nominal, schedule, size.InternalDiameter.InternalValue, size.Thickness.InternalValue, className)
            End If
        End Sub

        ''' <summary>
        ''' The size a new pipe takes (the editors' rule): from the class, its entry for 12 inch,
        ''' else its first; otherwise 12 inch schedule 40 (40S for stainless steel), else the
        ''' material's first size. The open case's sizes, else the table's.
        ''' </summary>
        Friend Shared Function DefaultSize(Optional material As en_Material = en_Material.CarbonSteel, Optional useClass As Boolean = False) As PipeSizeInfo
            Dim list As PipeSizeList
            If FlarenetApplication.Instance.IsCaseExists Then
                list = FlarenetApplication.Instance.CurrentCase.PipeSizes
            Else
                If m_Tables Is Nothing Then m_Tables = New PipeSizeList()
                list = m_Tables
            End If
            Dim size As PipeSizeInfo = Nothing
            If useClass Then
                Dim sizes = list.PipeClassList.Values.Where(Function(p) p.Material = material)
                size = If(sizes.FirstOrDefault(Function(p) p.Nominal = "12 inch"), sizes.FirstOrDefault())
            End If
            Dim schedule = If(material = en_Material.CarbonSteel, "40", "40S")
            Return If(If(size, list.AllPipeSizes.Find(Function(p) p.Material = material AndAlso p.Nominal = "12 inch" AndAlso p.Schedule = schedule)),
                      list.AllPipeSizes.Find(Function(p) p.Material = material))
        End Function

    End Class

End Namespace
