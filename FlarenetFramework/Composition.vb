Namespace FlarenetFramework

    ''' <summary>
    ''' A fraction per component of the case, in its Basis: mole fractions for MoleFraction and
    ''' MolecularWeight (the mol wt is given and the fractions follow from it), mass fractions
    ''' for Mass. Setting Basis converts the stored fractions through the components' mol wts.
    ''' A composition made for a case registers with its ComponentList, which resizes it when
    ''' components come and go and folds it when components are combined.
    ''' </summary>
    Public Class Composition
        Inherits BaseObject

        Private ReadOnly m_Components As ComponentList
        Private m_Fractions As New List(Of Double)
        Private ReadOnly m_Basis As BasisVar = AddVar(New BasisVar())

        ''' <summary>A composition over the open case's components (none when no case is open).</summary>
        Public Sub New()
            Me.New(If(FlarenetApplication.Instance.CurrentCase Is Nothing, Nothing, FlarenetApplication.Instance.CurrentCase.CompManager))
        End Sub

        ''' <summary>A composition over these components, all fractions 0.</summary>
        Public Sub New(components As ComponentList)
            m_Components = components
            If components IsNot Nothing Then components.Register(Me)
        End Sub

        ''' <summary>The basis of the stored fractions; setting it converts them between mole and mass.</summary>
        Public ReadOnly Property Basis As SimVarBase(Of en_Basis)
            Get
                Return m_Basis
            End Get
        End Property

        ''' <summary>The fraction of component i in the current basis.</summary>
        Public Property Fraction(i As Integer) As Double
            Get
                Return m_Fractions(i)
            End Get
            Set(value As Double)
                m_Fractions(i) = value
                OnPropertyChanged("Fraction")
            End Set
        End Property

        ''' <summary>A copy of the fractions in the current basis.</summary>
        Public ReadOnly Property FractionArray As Double()
            Get
                Return m_Fractions.ToArray()
            End Get
        End Property

        ''' <summary>The component family CompositionFromMolWt mixes from.</summary>
        Public Property FluidType As en_FluidType

        ''' <summary>The name of the source that owns this composition ("" for none).</summary>
        Public Property SourceName As String = String.Empty

        ''' <summary>The mean mol wt, Σ xᵢ·MWᵢ over the (normalised) mole fractions; 0 when all are 0.</summary>
        Public ReadOnly Property MolWt As Double
            Get
                Dim x = FractionsOn(en_Basis.MoleFraction), mw = MolWts()
                Dim total = x.Sum()
                If total = 0 Then Return 0
                Return x.Select(Function(f, i) f * mw(i)).Sum() / total
            End Get
        End Property

        ''' <summary>Scales the fractions so they sum to 1 (all 0 stays all 0).</summary>
        Public Sub Normalise()
            Dim total = m_Fractions.Sum()
            If total = 0 Then Return
            m_Fractions = m_Fractions.Select(Function(f) f / total).ToList()
            OnPropertyChanged("Fraction")
        End Sub

        ''' <summary>
        ''' Sets mole fractions that give molWt by mixing the two components of the family
        ''' (Component.Type = fluidType; all components when useAllComponents or when none is of
        ''' the family) whose mol wts bracket it; outside their range, the nearest one alone.
        ''' With setFractions False only the result is worked out. Returns the mol wt reached.
        ''' </summary>
        Public Function CompositionFromMolWt(molWt As Double, fluidType As en_FluidType, useAllComponents As Boolean, setFractions As Boolean) As Double
            Dim mw = MolWts()
            Dim family = Enumerable.Range(0, mw.Length).Where(Function(i) useAllComponents OrElse String.Equals(m_Components.Components(i).Type, fluidType.ToString(), StringComparison.OrdinalIgnoreCase)).ToList()
            If family.Count = 0 Then family = Enumerable.Range(0, mw.Length).ToList()
            If family.Count = 0 Then Return Me.MolWt
            Dim below = family.Where(Function(i) mw(i) <= molWt).OrderBy(Function(i) mw(i)).ToList()
            Dim above = family.Where(Function(i) mw(i) >= molWt).OrderBy(Function(i) mw(i)).ToList()
            Dim x(mw.Length - 1) As Double
            If below.Count = 0 Then
                x(above.First()) = 1
            ElseIf above.Count = 0 OrElse mw(above.First()) = mw(below.Last()) Then
                x(below.Last()) = 1
            Else
                Dim low = below.Last(), high = above.First()
                x(high) = (molWt - mw(low)) / (mw(high) - mw(low))
                x(low) = 1 - x(high)
            End If
            If setFractions Then SetFractionsOn(x, en_Basis.MoleFraction)
            Dim reached = x.Select(Function(f, i) f * mw(i)).Sum()
            Return If(CompareValue(reached, molWt) = 0, molWt, reached)
        End Function

        ''' <summary>Takes the fractions, basis and fluid type of other (no conversion); the source name stays.</summary>
        Public Sub CopyFrom(other As Composition)
            m_Fractions = New List(Of Double)(other.m_Fractions)
            m_Basis.SetRaw(other.Basis.Value)
            FluidType = other.FluidType
            OnPropertyChanged("Fraction")
        End Sub

        ''' <summary>A copy with its own fractions, registered with the same components.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), Composition)
            copy.m_Fractions = New List(Of Double)(m_Fractions)
            If m_Components IsNot Nothing Then m_Components.Register(copy)
            Return copy
        End Function

        ''' <summary>The fractions expressed in basis (only mole/mass matters); the sum is kept.</summary>
        Friend Function FractionsOn(basis As en_Basis) As Double()
            Return Converted(m_Fractions.ToArray(), m_Basis.Value = en_Basis.Mass, basis = en_Basis.Mass)
        End Function

        ''' <summary>Stores fractions given in basis, converted to the current basis.</summary>
        Friend Sub SetFractionsOn(values As Double(), basis As en_Basis)
            m_Fractions = Converted(values, basis = en_Basis.Mass, m_Basis.Value = en_Basis.Mass).ToList()
            OnPropertyChanged("Fraction")
        End Sub

        ''' <summary>Keeps the count equal to the number of components (new ones get 0).</summary>
        Friend Sub Resize(count As Integer)
            While m_Fractions.Count < count
                m_Fractions.Add(0)
            End While
        End Sub

        Friend Sub RemoveSlot(index As Integer)
            m_Fractions.RemoveAt(index)
        End Sub

        Private Function MolWts() As Double()
            If m_Components Is Nothing Then Return New Double() {}
            Return m_Components.Components.Select(Function(c) c.MolWt.InternalValue).ToArray()
        End Function

        ''' <summary>Mole ↔ mass: wᵢ ∝ xᵢ·MWᵢ, xᵢ ∝ wᵢ/MWᵢ, scaled to the same sum.</summary>
        Private Function Converted(values As Double(), fromMass As Boolean, toMass As Boolean) As Double()
            Dim total = values.Sum()
            If fromMass = toMass OrElse total = 0 Then Return values
            Dim mw = MolWts()
            Dim weighted = values.Select(Function(f, i) If(toMass, f * mw(i), f / mw(i))).ToArray()
            Dim scale = total / weighted.Sum()
            Return weighted.Select(Function(f) f * scale).ToArray()
        End Function

        ''' <summary>The basis var: a new value converts the owner's fractions first.</summary>
        Private Class BasisVar
            Inherits SimVarBase(Of en_Basis)

            Public Sub New()
                MyBase.New("Basis", en_Basis.MoleFraction)
            End Sub

            Public Overrides Property Value As en_Basis
                Get
                    Return m_Value
                End Get
                Set(value As en_Basis)
                    Dim owner = DirectCast(Me.Owner, Composition)
                    Dim fractions = owner.FractionsOn(value)
                    m_Value = value
                    owner.m_Fractions = fractions.ToList()
                    NotifyOwner()
                End Set
            End Property

            Friend Sub SetRaw(value As en_Basis)
                m_Value = value
                NotifyOwner()
            End Sub

        End Class

    End Class

End Namespace
