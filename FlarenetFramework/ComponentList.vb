Namespace FlarenetFramework

    ''' <summary>
    ''' The case's components in order, and every composition made for the case (held weakly, so
    ''' dropped copies go away): adding or removing a component resizes them all, combining
    ''' components folds them all.
    ''' </summary>
    Public Class ComponentList

        Private ReadOnly m_Compositions As New List(Of WeakReference(Of Composition))

        ''' <summary>The components; composition index i is component i.</summary>
        Public ReadOnly Property Components As New List(Of Component)

        ''' <summary>The compositions made for the case that are still in use.</summary>
        Friend ReadOnly Property Compositions As List(Of Composition)
            Get
                m_Compositions.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
                Return m_Compositions.Select(Function(w)
                                                 Dim c As Composition = Nothing
                                                 w.TryGetTarget(c)
                                                 Return c
                                             End Function).Where(Function(c) c IsNot Nothing).ToList()
            End Get
        End Property

        Friend Sub Register(c As Composition)
            m_Compositions.Add(New WeakReference(Of Composition)(c))
            c.Resize(Components.Count)
        End Sub

        ''' <summary>Appends a component; every composition gets a 0 fraction for it.</summary>
        Public Sub Add(comp As Component)
            Components.Add(comp)
            For Each c In Compositions
                c.Resize(Components.Count)
            Next
        End Sub

        ''' <summary>Removes a component and its fraction from every composition.</summary>
        Public Sub Remove(comp As Component)
            Dim index = Components.IndexOf(comp)
            If index < 0 Then Return
            Components.RemoveAt(index)
            For Each c In Compositions
                c.RemoveSlot(index)
            Next
        End Sub

        ''' <summary>Registers a new (hypothetical) component with the next free ID.</summary>
        Public Sub CreateNewComponent(comp As Component)
            comp.ID = If(Components.Count = 0, 1, Components.Max(Function(c) c.ID) + 1)
            Add(comp)
        End Sub

        ''' <summary>
        ''' Folds others into keep in every composition of the case and removes them. basis is a
        ''' Component.Basis: ModelDefined adds mole fractions, Mass adds mass fractions, Source
        ''' adds each composition's fractions in its own basis.
        ''' </summary>
        Public Sub CombineComponents(keep As Component, others As IList(Of Component), basis As Integer)
            Dim keepIndex = Components.IndexOf(keep)
            Dim folded = others.Where(Function(c) c IsNot keep AndAlso Components.Contains(c)).ToList()
            Dim indexes = folded.Select(Function(c) Components.IndexOf(c)).ToList()
            For Each c In Compositions
                Dim onBasis = c.Basis.Value
                If basis = Component.Basis.ModelDefined Then onBasis = en_Basis.MoleFraction
                If basis = Component.Basis.Mass Then onBasis = en_Basis.Mass
                Dim values = c.FractionsOn(onBasis)
                For Each i In indexes
                    values(keepIndex) += values(i)
                    values(i) = 0
                Next
                c.SetFractionsOn(values, onBasis)
            Next
            For Each comp In folded
                Remove(comp)
            Next
        End Sub

    End Class

End Namespace
