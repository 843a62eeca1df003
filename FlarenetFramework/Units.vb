Imports System.Globalization
Imports System.IO

Namespace FlarenetFramework

    ''' <summary>
    ''' Unit sets and conversions. Internal values are in the SI set; a unit of a set is
    ''' display = internal * Factor + Offset. -32767 (no value) passes through unchanged.
    ''' </summary>
    Public Class UnitConversion

        ''' <summary>
        ''' One unit of one quantity. Text is what GetUnit shows, and Factor and Offset turn an
        ''' internal value into this unit. Temperature in the British set has Factor 1.8 and Offset
        ''' 32, so 100 C shows as 100 * 1.8 + 32 = 212 F.
        ''' </summary>
        Private Class UnitDef
            Public Text As String
            Public Factor As Double
            Public Offset As Double
        End Class

        ''' <summary>
        ''' Factor 1 and Offset 0 are the defaults and leave a value unchanged. Every SI entry is
        ''' built this way, so each SI unit is the internal unit itself.
        ''' </summary>
        Private Shared Function U(text As String, Optional factor As Double = 1, Optional offset As Double = 0) As UnitDef
            Return New UnitDef With {.Text = text, .Factor = factor, .Offset = offset}
        End Function

        ''' <summary>Per quantity, the unit of the SI, METRIC and British sets.</summary>
        Private Shared ReadOnly m_Sets As New Dictionary(Of en_UnitEnum, UnitDef()) From {
            {en_UnitEnum.None, {U(""), U(""), U("")}},
            {en_UnitEnum.Length, {U("m"), U("m"), U("ft", 1 / 0.3048)}},
            {en_UnitEnum.SmallLength, {U("mm"), U("mm"), U("in", 1 / 25.4)}},
            {en_UnitEnum.Pressure, {U("kPa"), U("bar", 0.01), U("psi", 1 / 6.894757293)}},
            {en_UnitEnum.DeltaPressure, {U("kPa"), U("bar", 0.01), U("psi", 1 / 6.894757293)}},
            {en_UnitEnum.Temperature, {U("C"), U("C"), U("F", 1.8, 32)}},
            {en_UnitEnum.Velocity, {U("m/s"), U("m/s"), U("ft/s", 1 / 0.3048)}},
            {en_UnitEnum.MassFlow, {U("kg/h"), U("kg/h"), U("lb/h", 1 / 0.45359237)}},
            {en_UnitEnum.MolarFlow, {U("kgmole/h"), U("kgmole/h"), U("lbmole/h", 1 / 0.45359237)}},
            {en_UnitEnum.Density, {U("kg/m3"), U("kg/m3"), U("lb/ft3", 0.3048 ^ 3 / 0.45359237)}},
            {en_UnitEnum.RVS, {U("Pa"), U("Pa"), U("lb/ft/s2", 0.3048 / 0.45359237)}},
            {en_UnitEnum.MoleEnthalpy, {U("kJ/kgmole"), U("kJ/kgmole"), U("Btu/lbmole", 1 / 2.326)}},
            {en_UnitEnum.HeatCapacity, {U("kJ/kg/C"), U("kJ/kg/C"), U("Btu/lb/F", 1 / 4.1868)}},
            {en_UnitEnum.Conductivity, {U("W/m/K"), U("W/m/K"), U("Btu/h/ft/F", 1 / 1.730734666)}},
            {en_UnitEnum.HeatTransferCoefficient, {U("W/m2/K"), U("W/m2/K"), U("Btu/h/ft2/F", 1 / 5.678263341)}},
            {en_UnitEnum.Energy, {U("kW"), U("kW"), U("Btu/h", 3412.141633)}},
            {en_UnitEnum.Time, {U("s"), U("s"), U("s")}},
            {en_UnitEnum.Noise, {U("dB"), U("dB"), U("dB")}}}

        ''' <summary>Single units outside the sets, as internal → unit.</summary>
        Private Shared ReadOnly m_Units As New Dictionary(Of en_UnitEnum, UnitDef) From {
            {en_UnitEnum.bar, U("bar", 0.01)}}

        ''' <summary>The index of a set in m_Sets; DEFAULT is the current set.</summary>
        Private Shared Function SetIndex(units As en_Units) As Integer
            ' DEFAULT resolves to the set in the preferences. With no application instance or no
            ' preferences, it falls back to SI.
            If units = en_Units.DEFAULT Then
                Dim prefs = If(FlarenetApplication.Instance Is Nothing, Nothing, FlarenetApplication.Instance.GetPreferences())
                units = If(prefs Is Nothing, en_Units.SI, prefs.Units)
            End If
            ' The index must match the order of each array in m_Sets: SI 0, METRIC 1, British 2.
            ' Any other en_Units value also maps to 0, the SI unit.
            Select Case units
                Case en_Units.METRIC : Return 1
                Case en_Units.British : Return 2
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>
        ''' Indexes m_Sets directly, so a quantity with no entry there throws KeyNotFoundException.
        ''' Bar is one such quantity, since only m_Units holds it; GetUnitString returns an empty
        ''' string for bar before calling here.
        ''' </summary>
        Friend Shared Function GetUnit(unitType As en_UnitEnum, units As en_Units) As String
            Return m_Sets(unitType)(SetIndex(units)).Text
        End Function

        ''' <summary>
        ''' An internal 250 kPa in the METRIC set is 250 * 0.01 = 2.5 bar.
        ''' </summary>
        Friend Shared Function FromInternal(value As Double, unitType As en_UnitEnum, units As en_Units) As Double
            Return Apply(value, m_Sets(unitType)(SetIndex(units)))
        End Function

        ''' <summary>
        ''' 14.5 psi in the British set is 14.5 / (1 / 6.894757293), about 99.97 kPa internal.
        ''' </summary>
        Friend Shared Function ToInternal(value As Double, unitType As en_UnitEnum, units As en_Units) As Double
            Return Revert(value, m_Sets(unitType)(SetIndex(units)))
        End Function

        ''' <summary>A value given in the unit of that text (any unit set's unit of the quantity) as an internal value.</summary>
        Friend Shared Function ToInternalFromUnit(value As Double, unitType As Common.en_UnitEnum, unitText As String) As Double
            ' Tries SI, METRIC and British in that order and takes the first set whose unit text
            ' matches, ignoring case, so "PSI" and "psi" both use the British pressure unit: 10
            ' psi becomes about 68.95 kPa. A text no set knows leaves the value unchanged, as if
            ' already internal.
            For Each units In {Common.en_Units.SI, Common.en_Units.METRIC, Common.en_Units.British}
                If String.Equals(GetUnit(unitType, units), unitText, StringComparison.OrdinalIgnoreCase) Then Return ToInternal(value, unitType, units)
            Next
            Return value
        End Function

        ''' <summary>
        ''' The no-value check matters most with an offset. Without it, -32767 C converted to F
        ''' would become -58948.6, which no longer equals EmptyValue.
        ''' </summary>
        Private Shared Function Apply(value As Double, unit As UnitDef) As Double
            Return If(value = EmptyValue, value, value * unit.Factor + unit.Offset)
        End Function

        ''' <summary>
        ''' The exact inverse of Apply, so Revert(Apply(x)) gives x back. Every Factor in both
        ''' tables is non-zero, so the division is always defined.
        ''' </summary>
        Private Shared Function Revert(value As Double, unit As UnitDef) As Double
            Return If(value = EmptyValue, value, (value - unit.Offset) / unit.Factor)
        End Function

        ''' <summary>A value of unitType given in fromSet, expressed in toSet.</summary>
        Public Shared Function ConvertValueBetweenTwoUnitSets(value As Double, unitType As en_UnitEnum, fromSet As en_Units, toSet As en_Units) As Double
            ' Goes through the internal value. 1 bar from METRIC to British is 100 kPa internal,
            ' then 100 / 6.894757293, about 14.50 psi.
            Return FromInternal(ToInternal(value, unitType, fromSet), unitType, toSet)
        End Function

        ''' <summary>An internal value of the quantity, expressed in unit (e.g. kPa → bar).</summary>
        Public Shared Function GetValueInSpecifiedUnit(quantity As en_Units, value As Double, unit As en_UnitEnum) As Double
            ' Only a quantity present in m_Units may be passed as unit; any other throws
            ' KeyNotFoundException. An internal 250 kPa becomes 2.5 bar.
            Return Apply(value, m_Units(unit))
        End Function

        ''' <summary>A value given in unit, expressed as an internal value.</summary>
        Public Shared Function SetValueInSpecifiedUnit(quantity As en_Units, value As Double, unit As en_UnitEnum) As Double
            ' The inverse of GetValueInSpecifiedUnit: 2.5 bar gives 250 kPa internal.
            Return Revert(value, m_Units(unit))
        End Function

    End Class

    ''' <summary>
    ''' Number formats per class and variable, display units, XML attribute helpers, and the
    ''' program's settings files: the application configuration and the variable-format file.
    ''' </summary>
    Public Class XmlUtility

        ''' <summary>The variable-format table: "Class:Variable=format,...;".</summary>
        Private Const FormatTable As String =
            "Component:MolWt=f2,NBP=f2,StdLiquidDensity=f2,HeatOfCombustion=f2,WatsonK=f2,Pc=f2,Tc=f2,Vc=f2," &
            "CharacteristicVolume=f2,AcentricFactor=f2,SRK=f2,EnthalpyA=f2,EnthalpyB=f2,EnthalpyC=f2,EnthalpyD=f2,EnthalpyE=f2," &
            "EnthalpyF=f2,Entropy=f2,ViscosityA=f2,ViscosityB=f2;" &
            "Composition:Fraction=f4,MolWt=f2;" &
            "ControlValve:FlangeDiameter=f2,CustomAIVAttenuation=f2,CompressibleTransition=f2;" &
            "DpCurve:MolWt=f2;" &
            "DpCurvePt:MassFlow=f1,MolWt=f2,PresDrop=f3;" &
            "DynamicSourceCurvePoints:Time=f1;" &
            "DynamicTankModel:MetalConductivity=f3,MetalDensity=f1,MetalSpecificHeat=f3,MetalThk=f2," &
            "InsulationConductivity=f4,InsulationDensity=f1,InsulationSpecificHeat=f3,InsulationThk=f2," &
            "VapLiqC=f4,VapLiqm=f3,VapWallC=f4,VapWallm=f3,LiqWallC=f4,LiqWallm=f3,AirWallC=f4,AirWallm=f3;" &
            "Fitting:KOffset=f2,KMultipler=f2;" &
            "FlareTip:Diameter=f2,FittingLossCoefficient=f2,FittingLossCoefficientBasis=f2,CurveRefTemp=f2,PressureCorrectionFactor=f2,NetHeatingValue=f2;" &
            "FlowBleed:OfftakeMultiplier=f2,OfftakeOffset=f2,OfftakeMinimum=f2,OfftakeMaximum=f2,PressureDrop=f2,CustomAIVAttenuation=f2;" &
            "HorizontalSeparator:CustomAIVAttenuation=f2,CompressibleTransition=f2,Diameter=f2,Vsettling=f2,MaxDropletDiameter=f2,LiquidLevel=f2,DesignDiameter=f2,DesignDropletDiameter=f2," &
            "MaxVelocity=f2,DesignLength=f2,Length=f2,SeparationPathLength=f2,InitialLiqLevel=f2,HoldupTime=f2,PumpoutRate=f2;" &
            "OrificePlate:CustomAIVAttenuation=f2,CompressibleTransition=f2,Diameter=f2,UpstreamDiameterRatio=f2,DownstreamDiameterRatio=f2;" &
            "Pipe:FittingsLossOffset=f3,FittingsLossMultiply=f4,InternalDiameter=f2,WallThickness=f2,Roughness=f4," &
            "Length=f2,ElevationChange=f2,ThermalConductivity=f2,AllowableMinTemperature=f2,AllowableMaxTemperature=f2,CustomAIVAttenuation=f2," &
            "AIVBranchDiameter=f2,LengthMultiplier=f2,Temperature=f2,WindVelocity=f2,Emissivity=f2,Thickness=f2," &
            "InsulationThermalConductivity=f2,OutletTemperatureSpecification=f2,Duty=f2,DampingFactor=f2;" &
            "ReliefValve:FlangeDiameter=f2,CustomAIVAttenuation=f2,CompressibleTransition=f2,MAWP=f2,OrificeAreaPerValve=f2,MechPres=f2," &
            "MABP=f2,Vaporkd=f2,MultiPhaseKd=f2,Kb=f2,RestrictedLiftFrac=f2,IsentropicEfficiency=f2;" &
            "Result:dP=f2,TotalPresDrop=f2,Noise=f2,FrictionFactor=f4,Reynolds=f2,EquivlengthForPipeSummary=f2,Duty=f2," &
            "WallTemperature=f2,ExtTemperature=f2,HtcOverall=f2,HtcConvExternal=f2,HtcRadExt=f2,HtcInternal=f2,MassFlow=f2," &
            "RatedFlow=f2,MolarFlow=f2,MolWt=f2,PresProp=f2,PresTotal=f2,Temperature=f2,Velocity=f2," &
            "MachNo=f2,RhoV2=f2,Energy=f2,SPL=f2;" &
            "Scenario:Pressure=f2;" &
            "SourceData:InletPressure=f2,InletTemperature=f2,OutletTemperature=f2,MassFlow=f2,RatedFlow=f2,AllowableBackpressure=f2," &
            "BackPressure=f2,LiquidCd=f2,CpCv=f2,Compressibility=f2,VapourFraction=f2,VapourMolWt=f2," &
            "MolWt=f2,MolarFlow=f2,StaticPresDropForSummary=f2,TotalPresDropForSummary=f2,StaticPresDrop=f2,NonRecoverablePresDrop=f2," &
            "InletPresTotalCalc=f2,Tempincalc=f2,InletVelocity=f2,PresCalc=f2,PresTotalCalc=f2,TempCalc=f2," &
            "VelCalc=f2,MachNo=f2,RhoV2Calc=f2,SPLCalc=f2;" &
            "Tee:CustomAIVAttenuation=f2,CompressibleTransition=f2,Theta=f2,Body=f2;" &
            "VerticalSeparator:CustomAIVAttenuation=f2,CompressibleTransition=f2,Diameter=f2,Vsettling=f2,MaxDropletDiameter=f2,ResultDesignPropertyDiameter=f2"

        ''' <summary>
        ''' Returned by GetFormat for any class or variable the table lacks.
        ''' </summary>
        Private Const DefaultFormat As String = "f2"

        ''' <summary>Class name → variable name → "fN"/"eN".</summary>
        Friend Shared ReadOnly Property Formats As Dictionary(Of String, Dictionary(Of String, String)) =
            FormatTable.Split(";"c).Select(Function(s) s.Split(":"c)).ToDictionary(
                Function(p) p(0), Function(p) p(1).Split(","c).Select(Function(e) e.Split("="c)).ToDictionary(Function(e) e(0), Function(e) e(1)))

        ''' <summary>The format of a variable; "f2" when the table has none.</summary>
        Public Shared Function GetFormat(section As String, name As String) As String
            ' Formats is built once from FormatTable, by splitting on semicolons, colons, commas
            ' and equals signs in turn. A class listed twice, or a variable listed twice within
            ' one class, makes ToDictionary throw during that build, so each must appear once.
            Dim vars As Dictionary(Of String, String) = Nothing
            Dim format As String = Nothing
            ' A Nothing section or name gives the default without touching the dictionary.
            ' Composition and Fraction give f4, while Composition and Temperature give f2.
            If section IsNot Nothing AndAlso name IsNot Nothing AndAlso Formats.TryGetValue(section, vars) AndAlso vars.TryGetValue(name, format) Then Return format
            Return DefaultFormat
        End Function

        ''' <summary>The display unit of a quantity (an en_UnitEnum name) in the current set; "" when unknown.</summary>
        Public Shared Function GetUnitString(unitType As String) As String
            ' Parsing ignores case. IsDefined rejects numeric text such as "99", which TryParse
            ' accepts even for undefined values. Bar is refused because UnitConversion has no set
            ' entry for it.
            Dim kind As en_UnitEnum
            If Not [Enum].TryParse(unitType, True, kind) OrElse Not [Enum].IsDefined(GetType(en_UnitEnum), kind) OrElse kind = en_UnitEnum.bar Then Return String.Empty
            ' DEFAULT means the preference's set, or SI when there are no preferences.
            Return UnitConversion.GetUnit(kind, en_Units.DEFAULT)
        End Function

        Public Shared Sub SetAttributeValue(element As XElement, name As String, value As String)
            ' XElement.SetAttributeValue adds the attribute when missing, and removes it when
            ' value is Nothing.
            element.SetAttributeValue(name, value)
        End Sub

        ''' <summary>The attribute's value; "" when missing.</summary>
        Public Shared Function GetAttributeValue(element As XElement, name As String) As String
            Dim attribute = element.Attribute(name)
            ' Callers cannot tell a missing attribute from one whose value is empty.
            Return If(attribute Is Nothing, String.Empty, attribute.Value)
        End Function

#Region "Settings files"

        ''' <summary>
        ''' Both names are joined to SettingsFolder on every use, so changing SettingsFolder moves
        ''' all later reads and writes.
        ''' </summary>
        Private Const ConfigurationFile As String = "AppConfiguration.xml"
        Private Const VariableFormatFile As String = "VariableFormats.xml"

        ''' <summary>The folder of the settings files (preferences, formats, configuration).</summary>
        Public Shared Property SettingsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FlarenetFramework")

        ''' <summary>The configuration value of key, stored as given; "" when it was never set.</summary>
        Public Shared Function GetAppConfigurationValue(key As String) As String
            ' The file is read afresh on every call, with no cache. The first add element whose
            ' key attribute matches wins.
            Dim entry = ReadConfiguration().Elements("add").FirstOrDefault(Function(e) e.@key = key)
            Return If(entry Is Nothing, String.Empty, entry.@value)
        End Function

        ''' <summary>Sets a configuration value and writes the configuration file.</summary>
        Public Shared Sub SetAppConfigurationValue(key As String, value As String)
            ' Reads, changes and rewrites the whole file, so every other entry is kept as it was.
            Dim root = ReadConfiguration()
            Dim entry = root.Elements("add").FirstOrDefault(Function(e) e.@key = key)
            If entry Is Nothing Then
                ' A new key gets an add element holding only its key. The value is set on the next
                ' line, for new and existing entries alike.
                entry = <add key=<%= key %>/>
                root.Add(entry)
            End If
            entry.@value = value
            ' Save needs the folder to exist; CreateDirectory does nothing when it already does.
            Directory.CreateDirectory(SettingsFolder)
            root.Save(Path.Combine(SettingsFolder, ConfigurationFile))
        End Sub

        Private Shared Function ReadConfiguration() As XElement
            Dim file = Path.Combine(SettingsFolder, ConfigurationFile)
            ' A missing file gives an empty appSettings element, so the first
            ' SetAppConfigurationValue creates the file with that root.
            Return If(IO.File.Exists(file), XElement.Load(file), <appSettings/>)
        End Function

        ''' <summary>Writes the preference's number formats to the variable-format file.</summary>
        Public Shared Sub UpdateVariableFormatFile(p As Preference)
            ' One Class element per class, holding one Variable element per variable with its name
            ' and format. This is the shape ReadVariableFormatFile reads back.
            Dim root = <VariableFormats>
                           <%= From c In p.FormatDictionary Select
                               <Class name=<%= c.Key %>>
                                   <%= From v In c.Value Select <Variable name=<%= v.Key %> format=<%= v.Value %>/> %>
                               </Class> %>
                       </VariableFormats>
            Directory.CreateDirectory(SettingsFolder)
            ' Replaces the file as a whole on every call.
            root.Save(Path.Combine(SettingsFolder, VariableFormatFile))
        End Sub

        ''' <summary>Takes the formats of the variable-format file, when there is one, into the format table.</summary>
        Friend Shared Sub ReadVariableFormatFile()
            ' Without the file, the built-in table stays as it is.
            Dim file = Path.Combine(SettingsFolder, VariableFormatFile)
            If Not IO.File.Exists(file) Then Return
            ' Merges into Formats in place. Classes and variables in the file add or replace
            ' entries, and entries the file lacks keep their built-in formats. GetFormat returns
            ' the file's formats only after this has run.
            For Each c In XElement.Load(file).<Class>
                If Not Formats.ContainsKey(c.@name) Then Formats(c.@name) = New Dictionary(Of String, String)
                ' Each Variable overwrites any format already held for that name, including one
                ' read earlier from the same file.
                For Each v In c.<Variable>
                    Formats(c.@name)(v.@name) = v.@format
                Next
            Next
        End Sub

#End Region

    End Class

End Namespace
