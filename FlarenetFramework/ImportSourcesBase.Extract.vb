Namespace FlarenetFramework

    Partial Public MustInherit Class ImportSourcesBase

        ''' <summary>The case's sources by name: 1 relief valve, 0 any other source.</summary>
        Public Function GetAllSourceNames() As Dictionary(Of String, Integer)
            Dim names As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each source In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
                names(source.Name) = If(TypeOf source Is ReliefValve, 1, 0)
            Next
            Return names
        End Function

        ''' <summary>The source of that name; Nothing when the case has none.</summary>
        Friend Shared Function FindSource(name As String) As SourceBase
            Return FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new relief valve (type 1) or control valve of that name, with its data in every scenario, announced to the flowsheet.</summary>
        Friend Function CreateSource(name As String, type As Integer) As SourceBase
            Dim valveType = If(type = 1, GetType(ReliefValve), GetType(ControlValve))
            Dim source = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, valveType, True, True), SourceBase)
            source.Name = name
            OnAddUOToPFD(type, name)
            Return source
        End Function

        ''' <summary>
        ''' Writes every linked row into its flare source (created when missing) for each chosen
        ''' scenario. True when some value could not be written.
        ''' </summary>
        Public Overridable Function ExtractData() As Boolean
            Dim errors = False
            For Each row In m_Rows.Where(Function(r) r.FlareName.Length > 0)
                OnProgress("Extracting " & row.Name)
                Dim source = If(FindSource(row.FlareName), CreateSource(row.FlareName, row.Type))
                For Each scen In ScenarioSelected
                    errors = WriteSourceData(scen.GetSourceData(source.UID), row) OrElse errors
                Next
            Next
            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            Return errors
        End Function

        ''' <summary>Sets mass flow, inlet pressure and temperature of the source data from the row; True when a value was refused.</summary>
        Friend Function WriteSourceData(data As SourceData, row As ImportedSource) As Boolean
            Dim errors = False
            For Each pair In {Tuple.Create("MassFlow", row.MassFlow), Tuple.Create("InletPressure", row.Pressure), Tuple.Create("InletTemperature", row.Temperature)}
                Dim var = TryCast(data.PropertyByName(pair.Item1), DoubleSimVar)
                If var Is Nothing OrElse pair.Item2 = EmptyValue Then Continue For
                errors = Not String.IsNullOrEmpty(ExportKind.SetValueText(var, pair.Item2.ToString("R", Globalization.CultureInfo.InvariantCulture))) OrElse errors
            Next
            Return WriteComposition(data, row) OrElse errors
        End Function

        ''' <summary>
        ''' Sets the source data's composition (its Composition, once the source model has one)
        ''' from the row's fractions, normalised, matching the case's components by name. An
        ''' unknown component is offered to the host, which may add it; True when one stays unknown.
        ''' </summary>
        Private Function WriteComposition(data As SourceData, row As ImportedSource) As Boolean
            Dim info = GetType(SourceData).GetProperty("Composition")
            Dim composition = If(info Is Nothing OrElse row.Components.Count = 0, Nothing, TryCast(info.GetValue(data, Nothing), Composition))
            If composition Is Nothing Then Return False
            Dim errors = False
            For Each name In row.Components.Keys.Where(Function(n) ComponentIndex(n) < 0)
                If Not OnUnrecognizedPureComponent(name) AndAlso ComponentIndex(name) < 0 Then errors = True
            Next
            Dim fractions(FlarenetApplication.Instance.GetComponents().Count - 1) As Double
            For Each pair In row.Components.Where(Function(p) ComponentIndex(p.Key) >= 0)
                fractions(ComponentIndex(pair.Key)) = pair.Value
            Next
            composition.SetFractionsOn(fractions, If(row.MassBasis, Common.en_Basis.Mass, Common.en_Basis.MoleFraction))
            composition.Normalise()
            Return errors
        End Function

        Private Shared Function ComponentIndex(name As String) As Integer
            Return FlarenetApplication.Instance.GetComponents().FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
