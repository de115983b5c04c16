Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' An ordered collection of items that make up an array.
''' </summary>
<Serializable>
Public NotInheritable Class MMDimensions
    Inherits ModelMaker.UndoableCollection(Of MMDimension)


#Region "Utils"
    ''' <summary>
    ''' Builds the cartesian product of the elements of every dimension, with the first dimension
    ''' varying slowest. Dimensions of 2 and 3 elements give 6 combinations. No dimensions gives one
    ''' empty combination. Any dimension with no elements gives no combinations at all.
    ''' </summary>
    Private Class ElementEnumerator
        Private ReadOnly _allCombinations As New List(Of MMElements)

        <JsonIgnore>
        Public ReadOnly Property AllCombinations As List(Of MMElements)
            Get
                Return _allCombinations
            End Get
        End Property

        Private ReadOnly _numberOfDimensions As Integer
        Private ReadOnly _dimensions As MMDimensions

        Public Sub New(dimensions As MMDimensions)
            ' Nothing is treated as an empty collection, so the result is a single empty
            ' combination.
            If dimensions Is Nothing Then dimensions = New MMDimensions
            _dimensions = dimensions
            _numberOfDimensions = dimensions.Count
            thisElementComb(New MMElements, 0)
        End Sub

        Private Sub thisElementComb(higherNodes As MMElements, level As Integer)
            If level = _numberOfDimensions Then
                ' A copy is stored because higherNodes keeps being changed as the recursion
                ' unwinds. Storing the list itself would leave every entry empty. The copy holds
                ' the same element objects.
                _allCombinations.Add(deepCopy(higherNodes))
            Else
                For Each thisNode As MMElement In _dimensions(level).Elements
                    higherNodes.Add(thisNode)
                    thisElementComb(higherNodes, level + 1)     'recursive step
                    ' Removing the element after the recursive call restores the prefix for the
                    ' next element at this level.
                    higherNodes.Remove(thisNode)
                Next
            End If

        End Sub
        Private Function deepCopy(sourceElements As MMElements) As MMElements
            Dim copy As New MMElements
            For Each thisNode In sourceElements
                copy.Add(thisNode)
            Next
            Return copy
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Creates every combination of elements as a second order array.
    ''' </summary>
    ''' <returns>A  List of MMElementCollection.</returns>
    Public Function AllCombinations() As List(Of MMElements)
        Return New ElementEnumerator(Me).AllCombinations
    End Function

    ''' <summary>
    ''' Gets the combined dimensions approach
    ''' </summary>
    ''' <returns>Value decided on by the calculation engine</returns>
    ''' <exception cref="InvalidOperationException">If there are no dimensions</exception>
    <JsonIgnore>
    Public ReadOnly Property DimensionsApproach As SubscriptTreatmentType
        Get
            'We currently defer to the calculation engine for part of its preference. If they have any expansions then a table is shown.
            'Calculation's choice of dimensions can expand the table further but not compress it.
            'Therefore deferring to the calculation gives the richest data.
            If Count = 0 Then Throw New InvalidOperationException("Item has no dimensions - cannot show dimensions approach")
            ' Counts dimensions per approach, but only the number of distinct approaches is used
            ' below.
            Dim dimApproaches As New Dictionary(Of SubscriptTreatmentType, Integer)
            For index = 0 To Count - 1
                Dim [dim] = Me(index)
                If dimApproaches.ContainsKey([dim].AlternativesOrSegments) Then
                    dimApproaches([dim].AlternativesOrSegments) += 1
                Else
                    dimApproaches.Add([dim].AlternativesOrSegments, 1)
                End If
            Next
            Dim col As SubscriptTreatmentType
            ' The result is the shared approach only when every dimension agrees. Any mix, such as
            ' two Segments and one Alternatives, gives Alternatives.
            If dimApproaches.Count = 1 Then
                col = dimApproaches.First.Key
            Else
                col = SubscriptTreatmentType.Alternatives
            End If
            Return col
        End Get
    End Property

    ''' <summary>
    ''' Find every possible dimension within this model link.
    ''' </summary>
    Public Shared Function GetListOfAllDimensionsUsedInModel(project As IProject) As MMDimensions
        Dim returnList As New MMDimensions
        For Each item As IEquationNode In project.EquationNodes()
            If item.HasDimensions Then
                For index2 = 0 To item.Dimensions.Count - 1
                    Dim [dim] = item.Dimensions(index2)
                    ' Names match case-insensitively, so the first dimension met for a name wins
                    ' and later ones with that name are skipped. The order follows the equation
                    ' nodes.
                    If returnList.Contains([dim].Name) = False Then
                        returnList.Add([dim])
                    End If
                Next
            End If
        Next


        Return returnList
    End Function

    ''' <summary>
    ''' Comma delimited list of names of dimensions in This collection.
    ''' Does not include 'elements'
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' An empty collection gives "". Otherwise names are joined with no spaces, for example
        ' "Region,Year".
        If Count = 0 Then Return ""
        Dim s As New StringBuilder
        For thisDim = 0 To Count - 1
            s.Append(Items(thisDim).Name)
            If thisDim < Count - 1 Then
                s.Append(",")
            End If
        Next
        Return s.ToString()
    End Function

    Public Overrides Function GetHashCode() As Integer
        If Count = 0 Then Return 0
        Dim hash As Integer
        For Each [dim] In Items
            ' XOR does not depend on order, which matches Equals ignoring order.
            hash = hash Xor [dim].GetHashCode()
        Next
        Return hash
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        Dim other = TryCast(obj, MMDimensions)
        If other Is Nothing Then Return False
        ' Equality is by dimension name, case-insensitive, and ignores order. Both directions are
        ' checked.
        If Count <> other.Count Then Return False
        For Each [dim] In other
            If Contains([dim]) = False Then Return False
        Next
        For Each [dim] In Me
            If other.Contains([dim]) = False Then Return False
        Next

        Return True
    End Function

    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Create lists and adds 'extraDims' items.
    ''' </summary>
    ''' <remarks>
    ''' As a colleciton this class enforces the contents to be unique
    ''' for items.
    ''' </remarks>
    Public Sub New(dims As IEnumerable(Of MMDimension))
        MyBase.New(dims)
    End Sub

    Public Sub New(parent As MMDimension)
        MyBase.New(New List(Of MMDimension) From {parent})
    End Sub

    'Adds if not already present. Does not copy any children of newItem
    Public Overloads Sub Add(newItem As MMDimension)
        ' Uniqueness is by name, case-insensitive. A second dimension with the same name throws
        ' rather than being skipped.
        If Contains(newItem) Then
            Throw New InvalidOperationException(newItem.Name + " is already in the arrays for the chosen calculation")
        End If
        MyBase.Add(newItem)
    End Sub
    ''' <summary>
    ''' Add the common dimensions for the inputClicked item and the itemThatCan.
    ''' </summary>
    ''' <param name="mMDimensions"></param>
    Public Sub MergeRange(mMDimensions As MMDimensions)
        If mMDimensions Is Nothing OrElse mMDimensions.Count = 0 Then Exit Sub
        For Each [dim] In mMDimensions
            ' Names already present are skipped, so merging never hits the duplicate exception in
            ' Add.
            If Contains([dim]) = False Then
                Add([dim])
            End If
        Next
    End Sub

    Default Public Overloads ReadOnly Property Item(name As String) As MMDimension
        Get
            ' Returns Nothing when no dimension has this name.
            Return baseItemsOfName(name).FirstOrDefault
        End Get
    End Property

    Private Function baseItemsOfName(name As String) As IEnumerable(Of MMDimension)
        ' Lowercasing both sides makes every name lookup case-insensitive. A Nothing name throws
        ' here.
        name = name.ToLower
        Return Me.Items.Where(Function(x) x.Name.ToLower = name)
    End Function

    Default Public Overloads ReadOnly Property Item(index As Integer) As MMDimension
        Get
            ' Unlike the name lookup, an index outside 0 to Count - 1 throws instead of returning
            ' Nothing.
            If index >= 0 AndAlso index < Me.Count Then
                Return Me.Items(index)
            Else
                Throw New ArgumentOutOfRangeException
            End If
        End Get
    End Property

    Protected Overrides Sub SetItem(index As Integer, item As MMDimension)
        ' Replacing an item with one whose name is already present throws. This includes a
        ' dimension with the same name at the same index.
        If Contains(item) Then
            Throw New InvalidOperationException(item.Name + " is already in the arrays for the chosen calculation")
        End If
        MyBase.SetItem(index, item)
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As MMDimension)
        If Contains(item) Then
            Throw New InvalidOperationException(item.Name + " is already in the arrays for the chosen calculation")
        End If
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub ClearItems()
        MyBase.ClearItems()
    End Sub

    Public Overloads Property Items As IList(Of MMDimension)
        Get
            Return MyBase.Items
        End Get
        Set(value As IList(Of MMDimension))
            ' Replaces the whole contents, keeping the order of value.
            MyBase.Clear()
            For Each item As MMDimension In value
                MyBase.Add(item)
            Next
        End Set
    End Property

    Public Function Clone() As MMDimensions
        Dim copy As New MMDimensions
        For thisDim = 0 To Count - 1
            ' The copy holds the same dimension objects, so changes to a dimension show in both
            ' collections.
            copy.Add(Me(thisDim))
        Next
        Return copy
    End Function

    Public Overloads Function Contains(itemToFind As MMDimension) As Boolean
        ' Nothing is never contained.
        If itemToFind Is Nothing Then Return False
        Return Contains(itemToFind.Name)
    End Function
    Public Overloads Function Contains(name As String) As Boolean
        Return baseItemsOfName(name).Any
    End Function
    Public Overloads Function Remove(name As String) As Boolean
        name = name.ToLower
        If Contains(name) Then
            Dim itm = baseItemsOfName(name).First
            Return MyBase.Remove(itm)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Function that trims unique values from a MMDimensions collection
    ''' </summary>
    ''' <remarks>
    ''' Ther should never be two items with the same name.
    ''' Does not change the order of the items.
    ''' Can leave elements in the model which point to invalid dimensions
    ''' </remarks>
    Public Sub RemoveDuplicates()
        If Count = 0 Then Return
        Dim uniqueValues = Items.Distinct.ToList
        ' When Distinct removes nothing, the collection is left untouched.
        If uniqueValues.Count = Count Then Return
        ClearItems()
        For Each [dim] In uniqueValues.ToList
            Add([dim])
        Next
    End Sub

    ''' <summary>Returns whether's This instance contains all the dimensions of <param name="dimsAcross"></param>.</summary>
    Friend Overloads Function Contains(dimsAcross As MMDimensions) As Boolean
        If dimsAcross Is Nothing OrElse dimsAcross.Count = 0 Then Return True ' This is often used as criteria to see if only a subset is desired. If the array is emty then we want the result to be true.
        For Each [dim] In dimsAcross
            If Contains([dim]) = False Then Return False
        Next
        Return True
    End Function

End Class
