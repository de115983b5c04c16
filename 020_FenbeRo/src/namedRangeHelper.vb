Imports System.Text
Imports System.Text.RegularExpressions
Imports SpreadsheetGear

''' <summary>
''' Class <c>namedRangeHelper</c> contains methods to take a node name from a model and make it into a valid
''' Excel name.
''' </summary>
Public Class namedRangeHelper
    ''' <summary>
    ''' Matches an A1-style address: one to three letters, then a row with no leading zero, e.g.
    ''' "ABC12". Case is ignored, as Excel ignores it, so "abc12" is matched too.
    ''' </summary>
    Private Shared excelAddressMatcher As New Regex("^[A-Z]{1,3}[1-9][0-9]*$", RegexOptions.Compiled Or RegexOptions.IgnoreCase) ' this would be a range name that looks like a cell address.
    ''' <summary>
    ''' Only the start is tested, so anything beginning R or C (either case) plus a digit matches:
    ''' "R1C1", "r1c1", and also "R2D2".
    ''' </summary>
    Private Shared looksLikeR1C1Reference As New Regex("^[RC]\d", RegexOptions.Compiled Or RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Method <c>UniqueName</c> returns a new name that is guaranteed to be unique to the <c>Workbook</c>.
    ''' </summary>
    Public Shared Function UniqueName() As String
        ' "_obx" plus the 32 hex digits of a GUID without hyphens gives 36 characters. The
        ' leading underscore keeps it from ever matching either reference pattern.
        Return "_" & "obx" & Guid.NewGuid.ToString("N")
    End Function
    ''' <summary>
    ''' Method <c>ConvertStringToNamedRangeEquiv</c> returns a valid Excel name. This is used for the name of the range
    ''' IF NOT USED, GIVES A VISIBLE NAME.
    ''' </summary>
    ''' <param name="avoidTheseNames">A list of names to avoid, if necessary</param>
    Public Shared Function ConvertStringToNamedRangeEquiv(ByVal toConvert As String, ByVal avoidTheseNames As List(Of String)) As String

        Dim aNmeWithIllegalsReplaced As String = ReplaceInvalidNameCharsWithUnderscore(toConvert)

        ' A name that still reads as a reference gets an underscore in front, e.g. "R1C1"
        ' becomes "_R1C1".
        If isPossibleExcelCellReference(aNmeWithIllegalsReplaced) Then
            aNmeWithIllegalsReplaced = "_" & aNmeWithIllegalsReplaced
        End If
        ' Excel names can only have up to 255 characters. So if this has more, it will need to be trimmed.
        Return trimOverlongName(aNmeWithIllegalsReplaced, avoidTheseNames)
    End Function

    ''' <summary>
    ''' Method <c>GenerateNameForExcelNamedRange</c> returns a string. Make the name of the Excel Range 
    ''' """This has to be called before we can determine proper address of the range"""
    ''' </summary>
    ''' <param name="nodeName"></param>
    ''' <param name="elems">null if not subscripted</param>
    ''' <remarks>Can return Empty String if it returns a name already used.</remarks>
    ''' A valid Excel named range name.
    Public Shared Function GenerateNameForExcelNamedRange(existingNames As INames,
                                                 nodeName As String, elems As MMElements,
                                                 locationType As LocationType, axis As TimeAxis, Optional returnEmptyStringIfDuplicate As Boolean = True) As String
        ' replace invalid characters in names
        Dim aNameWithoutIllegals As String = PrefixForRangeRefs(ReplaceInvalidNameCharsWithUnderscore(nodeName))

        ' This also handles no name at all, and if it starts with a number.
        Dim returnedString As String = ""
        ' The name here is already replaced and prefixed. Names longer than 255 characters
        ' still pass, because length is checked separately below.
        If IsValidNamedRangeNameExceptLength(aNameWithoutIllegals) Then
            ' If subscripted, concatenate the name of each subscript. if not, use the variable name.

            Dim aNmeWithElems As String = combineBaseNameElemsTypeAndAxis(aNameWithoutIllegals, elems, locationType, axis)
            ' The INames overload cuts the name to 255 characters and adds "_1", "_2"... until
            ' the name is unused in the workbook.
            If aNmeWithElems.Length > GlobalConstants.GMaxNamedRangeNameLength Then
                returnedString = trimOverlongName(aNmeWithElems, existingNames)
            Else
                returnedString = aNmeWithElems
            End If
        Else
            ' If GUI is open, then we can ask the user for a name.
            returnedString = InputBox(String.Format("You asked for a named range to be inserted for the calculation '{0}'.But named ranges can only contain letters, numbers, periods and underscore characters. What do you want the named range to be called?", nodeName), "Calmeto")
        End If

        ' A duplicate gives "" by default. With returnEmptyStringIfDuplicate False the taken
        ' name is returned so the caller can move the current holder aside.
        If containsName(existingNames, returnedString) Then
            If returnEmptyStringIfDuplicate Then
                Return ""
            Else
                Return returnedString
            End If
        Else
            Return returnedString
        End If
    End Function

    ''' <summary>
    ''' Method <c>PrefixForRangeRefs</c> returns a string which is safe to use as a range name AND which will not be confused with a cell address
    '''  This is used for the name of the range
    '''  </summary>
    Private Shared Function PrefixForRangeRefs(ByVal testNme As String) As String
        ' For example "R1C1" becomes "name_R1C1". Names that are not reference-like pass
        ' through unchanged.
        If isPossibleExcelCellReference(testNme) Then
            Return "name_" & testNme
        End If
        Return testNme
    End Function


    ''' <summary>
    ''' Method <c>isPossibleExcelCellReference</c> returns True if Excel has put this type of address in the code. 
    ''' At todays specification, names cannot look like Cell or R1C1 references. The most obvious cause for this which I've seen
    ''' is a single exponent like 2e-9. This looks like column E, row 9, so we will get the R1C1 type addresses.
    ''' If the string passed to this starts with a letter and that letter is one of ABCDEFRC, and then a number is highly likely to be an Excel reference type.  
    ''' Microsoft specifies the need to check this because it is so confusing. Otherwise it gets confused and thinks that the user means something different from the name.
    ''' </summary>
    Private Shared Function isPossibleExcelCellReference(ByVal testNme As String) As Boolean
        If excelAddressMatcher.IsMatch(testNme) Then
            Return True
        ElseIf looksLikeR1C1Reference.IsMatch(testNme) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Names of 255 characters or fewer come back unchanged. Longer ones keep their first 255
    ''' characters. If that is taken, the tail is overwritten by a counter: "_1" keeps 253
    ''' original characters, and "_10" keeps 252, so the result is always 255 long.
    ''' </summary>
    Private Shared Function trimOverlongName(ByVal nameWithElems As String, existingNames As List(Of String)) As String
        If nameWithElems.Length <= GlobalConstants.GMaxNamedRangeNameLength Then
            Return nameWithElems
        End If
        ' Excel has a 255 character limit on name length.
        Dim aTrimmedString As String = nameWithElems.Substring(0, GlobalConstants.GMaxNamedRangeNameLength) 'should create a new string of 255 characters, beginning with the first element
        'Now add a number to that to ensure uniqueness
        If existingNames.Contains(aTrimmedString) Then
            Dim counter As Integer = 0
            Dim asNumString As String
            Do
                counter = counter + 1
                asNumString = counter.ToString
                ' trim the name down a bit so that there is room for the counter suffix
                aTrimmedString = aTrimmedString.Substring(0, GlobalConstants.GMaxNamedRangeNameLength - asNumString.Length - 1) & "_" & asNumString
            Loop While existingNames.Contains(aTrimmedString)
        End If
        Return aTrimmedString
    End Function
    ''' <summary>
    ''' Unlike the list overload this has no length check, so the input must be at least 255
    ''' characters or Substring throws.
    ''' </summary>
    Private Shared Function trimOverlongName(ByVal nameWithElems As String, existingNames As INames) As String
        Dim aTrimmedString = nameWithElems.Substring(0, GlobalConstants.GMaxNamedRangeNameLength) 'should create a new string of 255 characters, beginning with the first element
        'Now add a number to that to ensure uniqueness
        If containsName(existingNames, aTrimmedString) Then
            Dim counter As Integer = 0
            Dim asNumString As String
            Do
                counter = counter + 1
                asNumString = counter.ToString
                ' trim the name down a bit so that there is room for the counter suffix
                aTrimmedString = aTrimmedString.Substring(0, GlobalConstants.GMaxNamedRangeNameLength - asNumString.Length - 1) & "_" & asNumString
            Loop While containsName(existingNames, aTrimmedString)
        End If
        Return aTrimmedString
    End Function
    ''' <summary>
    ''' A lookup that throws, for example on a name Excel would reject, counts as not present.
    ''' </summary>
    Private Shared Function containsName(existing As INames, tName As String) As Boolean
        Try
            Return existing.Item(tName) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Method <c>combineBaseNameElemsTypeAndAxis</c> returns a string. 
    ''' This puts together the charsReplaced, the element names for each element in elems separated by full stop, then BEG/NEG/FLOW depending on locationType, then finally .2 for secondary axis.
    ''' </summary>
    ''' <param name="charsReplaced">The name of the model node after invalid characters have been replaced with underscores</param>
    ''' <param name="elems">null if not subscripted</param>
    ''' <param name="locType"></param>
    ''' <param name="axis">Usually primary, but possibly secondary.</param>
    Private Shared Function combineBaseNameElemsTypeAndAxis(ByVal charsReplaced As String, elems As MMElements, locType As LocationType, axis As TimeAxis) As String
        ' We need full stops to separate these.
        Dim aNameBuilder As New StringBuilder
        aNameBuilder.Append(charsReplaced)

        ' Now add in the elements if it's subscripted.
        Dim aBuiltElementString As String
        ' Commas and any other disallowed characters in the element list become full stops, so
        ' elements read as dot-separated parts of the name.
        If elems IsNot Nothing Then
            ' aBuiltElementString can't be too long. elems can't have more than 255 characters BUT it could be zero characters
            ' so we need the name + beg/neg/flow (max of 4 characters) + full stop (which this preceeds with) +
            ' 3 or fewer characters because we will have a secondary axis.
            aBuiltElementString = replaceInvalidNameChars(elems.AsCommaSeparatedList, ".")
            aNameBuilder.Append("." & aBuiltElementString)
        End If
        ' StandardOrClosing adds no suffix. Any LocationType value not listed throws.
        Select Case locType
            Case LocationType.Opening
                aNameBuilder.Append(".BEG")
            Case LocationType.SignSwitch
                aNameBuilder.Append(".NEG")
            Case LocationType.Movement
                aNameBuilder.Append(".FLOW")
            Case LocationType.StandardOrClosing
            Case Else
                Throw New InvalidOperationException(locType.ToString)
        End Select
        ' For example, a base "Sales" with Movement on the secondary axis gives
        ' "Sales.FLOW.2".
        If axis = TimeAxis.Secondary Then aNameBuilder.Append(".2")
        ' the name can't be longer than the sum of those three.
        Return aNameBuilder.ToString
    End Function

    ''' <summary>
    ''' Method <c>ReplaceInvalidNameCharsWithUnderscore</c> You cannot have any character in a name EXCEPT numbers, upper or lower case letters, underscore, 
    ''' (Actually Backslash is ALSO allowed, but Excel always replaces that with an exclamation mark for some reason)
    ''' It also mustn't start with a number.    i.e. _[A-z][0-?]
    ''' </summary>
    Public Shared Function ReplaceInvalidNameCharsWithUnderscore(ByVal v As String) As String
        Dim aNme As String = replaceInvalidNameChars(v, "_")
        ' An empty input throws ArgumentOutOfRangeException here, because Substring needs at
        ' least one character.
        Dim aChar As String = aNme.Substring(0, 1).ToUpper
        ' Anything not starting with a letter gets a leading underscore, e.g. "1st" becomes
        ' "_1st" and "_x" becomes "__x".
        If aChar < "A" OrElse aChar > "Z" Then
            Return "_" & aNme
        Else
            Return aNme
        End If
    End Function


    ''' <summary>
    ''' Method <c>replaceInvalidNameChars</c> This removes any illegal characters AND TILDES, it replaces whitespace with the replaceWith character
    ''' to prevent name clash.
    ''' </summary>
    Private Shared Function replaceInvalidNameChars(ByVal v As String, ByVal replaceWith As String) As String
        Dim aNmeWithIllegalsReplaced As String
        ' Each disallowed character is replaced one-for-one, so length is kept. Different
        ' inputs can therefore map to the same name, e.g. "a b" and "a-b" both give "a_b".
        Dim aNmeWithWhiteSpaceReplaced As String = Regex.Replace(v, "[^a-zA-Z0-9._]", replaceWith)
        aNmeWithIllegalsReplaced = Regex.Replace(aNmeWithWhiteSpaceReplaced, "\s", replaceWith)
        Return aNmeWithIllegalsReplaced.Replace("~", replaceWith)
    End Function

    ''' <summary>
    ''' \w also admits digits, underscore and non-ASCII letters. The regex accepts an empty
    ''' string, but indexing its first character then throws. Length is not checked.
    ''' </summary>
    Public Shared Function IsValidNamedRangeNameExceptLength(proposedName As String) As Boolean
        Dim regex As New Regex("^[\w\\.]*$")
        ' Can contain letters, digits, underscore (_), backslash (\) or period, no spaces at all.
        If Not regex.IsMatch(proposedName) Then Return False
        If Not Char.IsLetter(proposedName(0)) AndAlso
                Not proposedName.StartsWith("_") AndAlso
                Not proposedName.StartsWith("\") Then Return False
        Return True
    End Function

End Class
