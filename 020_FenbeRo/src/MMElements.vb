Imports Newtonsoft.Json
Imports ModelMaker
<Serializable()>
Public Class MMElements
    Inherits UndoableCollection(Of MMElement)

    Private _Parent As MMDimension

    ''' <summary>
    ''' The copy goes through the JSON constructor, so its elements are added without dimension
    ''' checks and its Parent is left as Nothing.
    ''' </summary>
    Public Overloads Function Clone() As MMElements
        Return New MMElements(Items.ToList())
    End Function

    Public Overloads Sub AddRange(values As IEnumerable(Of MMElement))
        ' Wraps all the adds in one composite undo step, so a single undo reverts every element
        ' added here.
        UndoManager.Instance.PushComposite("AddRange")
        For Each element In values
            Add(element)
        Next
        UndoManager.Instance.PopComposite(False)
    End Sub

    ''' <summary>
    ''' Test if the proposed new subscript would be valid for the model.
    ''' </summary>
    ''' <param name="newSubscriptText">The proposed list of element names. Each element provided as a string. </param>
    ''' <returns>The new elements; throws if any proposed element is invalid</returns>
    ''' <remarks>called from UI when trying to
    ''' modify a subscript by adding a new element.</remarks>
    Public Shared Function GetInstanceIfElementsValid(newSubscriptText() As String, subToEdit As MMDimension) As MMElements
        Return elementsValid(newSubscriptText, subToEdit)
    End Function


    Private Shared Function numericElements(elemDesc As String, parentDim As MMDimension) As List(Of MMElementNumeric)
        Dim elemsToReturn As New List(Of MMElementNumeric)
        If elemDesc.Contains(":") Then
            'assume we have a string of the form x:y
            Dim positionCOLON As Integer
            ' InStr and Mid are 1-based. For "12:15" the colon is at 3, giving 12 and 15, and the
            ' loop adds 12, 13, 14 and 15.
            positionCOLON = InStr(elemDesc, ":")
            Dim firstNumberText As String = Mid(elemDesc, 1, positionCOLON - 1)
            Dim firstNumberInt As Integer = CInt(firstNumberText)
            Dim lastNumberText As String = Mid(elemDesc, positionCOLON + 1)
            Dim lastNumberInt As Integer = CInt(lastNumberText)
            ' If the first number is greater than the last, no elements are produced and an empty
            ' list is returned.
            For i As Integer = firstNumberInt To lastNumberInt
                elemsToReturn.Add(New MMElementNumeric(i, parentDim))
            Next
        Else
            Try
                ' A single number that cannot convert to Integer is reported as an element-invalid
                ' exception.
                elemsToReturn.Add(New MMElementNumeric(CInt(elemDesc), parentDim))
            Catch excep As Exception
                Throw New CalmetoElementInvalidException(elemDesc & " is not a valid numeric element")
            End Try
        End If
        Return elemsToReturn
    End Function

    Private Shared Function elementsValid(elementList As String(), parentDimension As MMDimension) As MMElements
        Dim validatedElementsList As New List(Of String)
        Dim testingElemText As String
        ' The result carries the dimension as Parent, so every Add below adopts or checks against
        ' that dimension.
        Dim elemsToReturn As New MMElements(parentDimension)
        ' The dimension's type decides how every entry is read, and numeric is tested before date.
        Dim subIsNumeric As Boolean = TypeOf parentDimension Is MMDimensionNumeric
        Dim subIsDate As Boolean = TypeOf parentDimension Is MMDimensionDate

        'eg elementlist: 1,2,3,cat,dog,3:12
        For i As Integer = 0 To elementList.Length - 1
            ' Entries are trimmed before testing, but the error message shows the untrimmed text.
            testingElemText = Trim(elementList(i))
            ' All entries are validated before any element is built, so one bad entry means
            ' nothing is created.
            If isValidElement(testingElemText, subIsNumeric, subIsDate) Then
                validatedElementsList.Add(testingElemText)
            Else
                'raise error
                Throw New CalmetoElementInvalidException(elementList(i) & " is not a valid element.")
            End If
        Next

        'now we KNOW we have no strings of the form ":" in our elements, create all new MMElements
        Dim elementListValidated As String() = validatedElementsList.ToArray
        ' For example, "1, 3:5, 9" on a numeric dimension gives 1, 3, 4, 5 and 9.
        For i As Integer = 0 To elementListValidated.Length - 1
            If subIsNumeric Then
                Dim newElems = numericElements(elementListValidated(i), parentDimension)
                If newElems Is Nothing Then
                    Throw New CalmetoElementInvalidException(elementListValidated(i) & " is not a valid element. Are you trying to do a range? The syntax for that is x:y e.g. 1:10.")
                Else
                    ' AddRange records all elements from one range as a single undo step.
                    elemsToReturn.AddRange(newElems)
                End If
            ElseIf subIsDate Then
                Dim newElem = convertToDateElement(elementListValidated(i), parentDimension)
                If newElem Is Nothing Then
                    Throw New CalmetoElementInvalidException(elementListValidated(i) & " is not a valid element. Are you trying to do a range? The syntax for that is x:y e.g. 1:10.")
                Else
                    elemsToReturn.Add(newElem)
                End If

            Else
                Dim newElem As New MMElement(elementListValidated(i), parentDimension)
                elemsToReturn.Add(newElem)
            End If
        Next
        Return elemsToReturn
    End Function

    ''' <summary>
    ''' take text representation of a date, and return an MMElementDate
    ''' </summary>
    ''' <param name="elemDesc"></param>
    ''' <param name="parentDim"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function convertToDateElement(elemDesc As String, parentDim As MMDimension) As MMElementDate
        ' The strict check runs first. The second parse uses the current culture without
        ' NoCurrentDateDefault.
        If isValidDateElement(elemDesc) Then
            Dim newDate As Date
            'convert to date format
            If (Date.TryParse(elemDesc, newDate)) Then
                Return New MMElementDate(newDate, parentDim)
            Else
                Throw New CalmetoElementInvalidException(elemDesc & " is not a valid date element")
            End If
        Else
            Throw New CalmetoElementInvalidException(elemDesc & " is not a valid date element")
        End If
    End Function

    Private Shared Function isValidElement(testElem As String, isNumeric As Boolean, isDate As Boolean) As Boolean
        If isNumeric Then
            Return validElementNumeric(testElem)
        ElseIf isDate Then
            Return isValidDateElement(testElem)
        Else
            Return validElementString(testElem)
        End If
    End Function

    ''' <summary>
    ''' Validates (but doesn't convert to date object) text entry representing a date
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function isValidDateElement(input As String) As Boolean
        Dim parsedDate As Date
        ' NoCurrentDateDefault puts a time-only entry on 1 January 0001. With the zero-time rule
        ' this rejects any time of day, and bare midnight such as "00:00" equals Date.MinValue and
        ' fails the last test.
        If Date.TryParse(input, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, parsedDate) _
        AndAlso parsedDate.Hour = 0 AndAlso parsedDate.Minute = 0 AndAlso parsedDate.Second = 0 AndAlso parsedDate.Millisecond = 0 AndAlso
        DateTime.Compare(parsedDate, Date.MinValue) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function validElementNumeric(testElem As String) As Boolean
        'is a valid element name if it's the digits (1:0) OR if it's digits colon digits
        Dim testArray() As String = testElem.Split(":")
        Select Case testArray.Length
            Case 1
                ' IsMatch is unanchored, so a part passes if it contains at least one digit or
                ' underscore.
                Dim numRegEx As New System.Text.RegularExpressions.Regex("[0-9_]+")
                Return numRegEx.IsMatch(testArray(0))
            Case 2
                ' Each half must read as a number, as the range is built from both with CInt. And
                ' evaluates both sides.
                Return IsNumeric(testArray(0)) And IsNumeric(testArray(1))
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function validElementString(testElem As String) As Boolean
        ' IsMatch is unanchored, so the text passes if a letter or underscore appears anywhere in
        ' it.
        Dim strRegEx As New System.Text.RegularExpressions.Regex("[a-zA-Z_][a-zA-Z0-9_]*")
        If Not strRegEx.IsMatch(testElem) Then
            Return False
        Else
            'check that the brackets match.
            '(is also invalid in the middle of a variable name, but this function won't protect us from that
            Dim numOpenBrackets As Integer
            Dim numCloseBrackets As Integer
            ' Only the totals are compared, so ")(" passes the bracket check just as "()" does.
            For i As Integer = 0 To testElem.Length - 1
                If testElem(i) = "(" Then numOpenBrackets += 1
                If testElem(i) = ")" Then numCloseBrackets += 1
            Next
            Return numCloseBrackets = numOpenBrackets
        End If
    End Function

    ''' <summary>
    ''' ie the per-level toArrayDut method
    ''' Used on one object AxisLabels.Elements, so must serve both sub and equiv
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AsCommaSeparatedList() As String
        ' Names are joined with "," and no spaces, e.g. "a,b,c". An empty collection gives "".
        Dim sToReturn As String = ""
        Dim firstTime As Boolean = True
        If Count = 0 Then Return ""
        For Each elem As MMElement In Me
            If firstTime Then
                sToReturn = sToReturn & elem.Name
                firstTime = False
            Else
                sToReturn = sToReturn & "," & elem.Name
            End If
        Next
        Return sToReturn
    End Function

    '---------------------------------
    'Constructors
    '----------------------------------

    ' you can have zero elements this is used on a subscript level to implement a list of elements called lhs in a loop
    ' it is used for enum variables where the num elements might be less than the max
    ' in this case it is possible to have no elements

    Private Sub BaseAddRange(values As IEnumerable(Of MMElement))
        UndoManager.Instance.PushComposite("BaseAddRange")
        For Each element In values
            Add(element)
        Next
        UndoManager.Instance.PopComposite(False)
    End Sub

    Sub New(elementList As String, dims As MMDimensions, elemDim1to1Correspondence As Boolean)
        ' Only one leading "[" and one trailing "]" are removed.
        If Left(elementList, 1) = "[" Then elementList = Mid(elementList, 2)
        If Right(elementList, 1) = "]" Then elementList = Left(elementList, Len(elementList) - 1)
        Dim delimitedElements() As String = elementList.Split(",")
        Dim dimsList As New List(Of MMDimension)
        ' A single name is looked up across all dimensions, and the first dimension holding it
        ' wins.
        If delimitedElements.Count = 1 Then
            'just one element specified. whether 1 sub or more than one sub, there is one elem from 1 sub so don't need to worry about correspondence
            Dim elem As MMElement = findElemInDimensions(elementList, dims)
            If elem Is Nothing Then Throw New ArgumentOutOfRangeException("Element Name " & elementList & " is not a valid array element for this model")
            Me.Add(elem)
        Else
            If elemDim1to1Correspondence Then
                ' In 1-to-1 mode the number of names must equal the number of dimensions.
                If dims.Count <> delimitedElements.Count Then Throw New InvalidOperationException(dims.Count.ToString & " dimensions but only " & delimitedElements.Count.ToString & " elements")
                process1to1(delimitedElements, dims)
            Else
                ' Every name is tried against every dimension, and names missing from a dimension
                ' are skipped. This instance has no Parent, so Add throws if two names are found
                ' in the same dimension.
                For n As Integer = 0 To dims.Count - 1
                    For elemIndex As Integer = 0 To delimitedElements.Count - 1
                        If elemIndex < delimitedElements.Count Then
                            Dim dimen = dims(n)
                            Dim elemText = delimitedElements(elemIndex)
                            Dim elem As MMElement = findElemInDimension(elemText, dimen)
                            If Not elem Is Nothing Then Me.Add(elem)
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    Private Sub process1to1(elementList() As String, dims As MMDimensions)
        'per dimension, find an element called elementList(i) elementList() coming from x(a,b) expression.
        Dim elemFound As Boolean = False
        ' Sized dims.Count + 1, but only indices below dims.Count are used. Each dimension may
        ' take one name.
        Dim dimsDone(dims.Count) As Boolean
        ' Each name goes to the first unused dimension that contains it, so dimension order
        ' decides ties.
        For i As Integer = 0 To elementList.Count - 1
            'add elem1 name(a) to dimensions
            elemFound = False
            For n As Integer = 0 To dims.Count - 1
                If Not elemFound Then
                    If Not dimsDone(n) Then
                        Dim dimen = dims(n)
                        Dim elemText = elementList(i)
                        If dimen.Elements.Contains(elemText) Then
                            ' Taken as Contains found it: trimmed, ignoring case.
                            Me.Add(dimen.Elements(elemText.Trim))
                            elemFound = True
                            dimsDone(n) = True
                        End If
                    End If
                End If
            Next
            ' Stops at the first name that no remaining dimension holds. Elements already added
            ' stay in place.
            If Not elemFound Then Exit For
        Next
    End Sub

    Private Function FindByName(name As String) As MMElement
        ' Exact, case-sensitive match that returns the first hit or Nothing. The name indexer
        ' ignores case and throws instead.
        Dim elementsWithName = From x In Items Where x.Name = name
        If elementsWithName.Any Then
            Return elementsWithName.First
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function findElemInDimension(elemName As String, dimen As MMDimension) As MMElement
        Return dimen.Elements.FindByName(elemName)
    End Function

    Private Shared Function findElemInDimensions(elemName As String, dims As MMDimensions) As MMElement
        ' Dimensions are searched in order, and the first match wins.
        For Each dim1 In dims
            Dim elemPossible As MMElement = dim1.Elements.FindByName(elemName)
            If Not elemPossible Is Nothing Then Return elemPossible
        Next
        Return Nothing
    End Function

    Public Property Parent As MMDimension
        'NB element doesn't NEED a parent. It can be a member of a GROUP
        Get
            Return _Parent
        End Get
        Set
            _Parent = Value
        End Set
    End Property

    Public Sub New()
        Parent = Nothing
    End Sub

    Public Sub New(Parent As MMDimension)
        Me.Parent = Parent
    End Sub

    <JsonConstructor>
    Public Sub New(Items As IEnumerable(Of MMElement))
        ' While this flag is set, Add skips the dimension checks so deserialised data loads as
        ' stored. It is cleared afterwards.
        _jsonInstall = True
        AddRange(Items)
        _jsonInstall = False
    End Sub

    <JsonIgnore>
    Public ReadOnly Property IsNull() As Boolean
        Get
            ' True for an empty collection.
            Return Not Me.Any
        End Get
    End Property

    Private _jsonInstall As Boolean

    Public Overloads Sub Add(newElem As MMElement)
        If _jsonInstall Then
            'just add it with no checks
            If newElem.Parent Is Nothing Then newElem.Parent = Me.Parent
            MyBase.Add(newElem)
            Exit Sub
        End If
        ' With no Parent the collection mixes dimensions but holds at most one element from each.
        ' With a Parent, every element must belong to that dimension.
        If Me.Parent Is Nothing Then
            If alreadyHaveElemOfThisDimension(newElem) Then Throw New InvalidOperationException("Cannot add two elements from the same dimension")
        Else
            If newElem.Parent Is Nothing Then
                newElem.Parent = Me.Parent
            ElseIf Not newElem.Parent.Equals(Me.Parent) Then
                Throw New InvalidOperationException("That element is not a member of this array")
            End If
        End If
        MyBase.Add(newElem)
    End Sub

    Private Function alreadyHaveElemOfThisDimension(newElem As MMElement) As Boolean
        Dim newElemParent As MMDimension = newElem.Parent
        For Each existingElem As MMElement In MyBase.Items
            If existingElem.Parent.Equals(newElemParent) Then Return True
        Next
        Return False
    End Function

    Public Sub AddByName(pElemText As String, parentDimension As MMDimension)
        ' The lookup is case-sensitive.
        Add(parentDimension.Elements.FindByName(pElemText))
    End Sub

    Public Shared Function FromString(node As IEquationNode, value As String) As MMElements
        ' Trim with characters removes every leading and trailing "(" and ")", so "((a, b))" gives
        ' "a" and "b".
        Dim elemNames As String() = value.Trim().Trim("(", ")").Split(",")
        Dim dims As MMDimensions = node.Dimensions
        Dim elems As New MMElements

        For index As Integer = 0 To elemNames.Length - 1
            Dim ename As String = elemNames(index).Trim()

            ' SingleOrDefault throws if more than one of the node's dimensions contains the name.
            ' A name found in no dimension is skipped.
            Dim dim1 As MMDimension = (From dimen In dims Where dimen.Elements.Contains(ename)).SingleOrDefault()
            If dim1 IsNot Nothing Then
                elems.Add(dim1.Elements(ename))
            End If
        Next

        Return elems
    End Function

    <JsonIgnore>
    Default Public Overloads ReadOnly Property Item(name As String) As MMElement
        'like dictionary with the name as the key
        Get
            ' Case-insensitive, and the first match wins. An unknown name throws
            ' KeyNotFoundException.
            Dim _list = From x In Me Where x.Name.ToUpper = name.ToUpper
            If _list.Any Then
                Return _list.First
            Else
                Throw New KeyNotFoundException("Could not find the item called " & name)
            End If
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(index As Integer) As MMElement
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    Public Overloads Function Contains(name As String) As Boolean
        ' Both sides are trimmed and upper-cased, so " Cat" matches "cat".
        Dim _list = From x In Me Where x.Name.ToUpper.Trim = name.ToUpper.Trim
        Return _list.Any
    End Function

    ''' <summary> Remove element(s) based on name.
    ''' This is overrding the List Remove method, hence element name rather than object (and no object overload)
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns> 
    Public Overloads Function Remove(name As String) As Boolean
        ' Uses the case-insensitive indexer, so an unknown name throws KeyNotFoundException from
        ' here.
        Dim elemToRemove As MMElement = Item(name)
        If Not elemToRemove Is Nothing Then
            Return MyBase.Remove(elemToRemove)
        Else
            Return False
        End If
    End Function

    Public Overrides Function ToString() As String
        Dim list As String = ""
        For Each s As MMElement In Me
            If list = "" Then
                list = s.Name
            Else
                list = list & "," & s.Name
            End If
        Next
        Return list
    End Function


    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If TypeOf obj Is MMElements Then
            Dim otherSub As MMElements = CType(obj, MMElements)
            ' Two empty collections are equal. Otherwise order is ignored: the counts must match
            ' and each of these elements must be found in the other.
            If Me.IsNull AndAlso otherSub.IsNull Then Return True
            If otherSub.Count = Me.Count Then
                For Each element As MMElement In Me
                    If Not otherSub.Contains(element) Then Return False
                Next
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        If IsNull Then Return 0
        Dim hash As Integer
        For Each elem In Me
            ' XOR is order-independent, which matches Equals. An empty collection hashes to 0.
            hash = hash Xor elem.GetHashCode
        Next
        Return hash
    End Function

    ''' <summary>
    ''' Does this collection contain every element in sheetElems
    ''' </summary>
    ''' <param name="sheetElems"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ContainsAll(sheetElems As MMElements) As Boolean
        ' A Nothing or empty argument counts as contained.
        If sheetElems Is Nothing Then Return True
        For Each element As MMElement In sheetElems
            If Not Me.Contains(element) Then Return False
        Next
        Return True
    End Function

End Class
