Imports System.ComponentModel
Imports Newtonsoft.Json

''' <summary>
''' An potential component that goes to make up a dimension <see cref="MMDimension"/>.
''' </summary>
<Serializable>
Public Class MMElement
    Implements INotifyPropertyChanged

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(name As String, parentDimension As MMDimension)
        ' The name is trimmed. A Nothing name throws here.
        _myName = name.Trim
        Parent = parentDimension
    End Sub

    Public Sub New(Name As String)
        _myName = Name.Trim()
    End Sub
#End Region

    Private _myName As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Parent As MMDimension

    <JsonIgnore>
    Public Property WhereNameInput As SpreadsheetGear.IRange

    Public Property Name As String
        Get
            Return _myName
        End Get
        Set(value As String)
            ' A name can be set only once, while it is still empty. Any later assignment throws.
            If String.IsNullOrEmpty(_myName) Then
                Dim oldValue = _myName
                _myName = value.Trim
                RaisePropertyChanged("Name")
                ' Undo and redo call UndoRedoName directly, which skips the set-once check. Undo
                ' can therefore put back the empty name.
                Dim r As New ModelMaker.Undoable(Of String)($"{NameOf(MMElement)}.{NameOf(Name)}", AddressOf UndoRedoName, AddressOf UndoRedoName, oldValue, _myName)
                ModelMaker.UndoManager.Instance.Add(r)
            Else
                Throw New InvalidOperationException
            End If
        End Set
    End Property
    Private Sub UndoRedoName(state As String)
        _myName = state
        RaisePropertyChanged("Name")
    End Sub
    ''' <summary>
    ''' Raises the <see cref="E:PropertyChanged" /> event.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    Protected Sub RaisePropertyChanged(propertyName As String)
        Dim e As New PropertyChangedEventArgs(propertyName)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Indicates whether the current object is equal to another object of the same type.
    ''' </summary>
    ''' <param name="obj">An object to compare with this object.</param>
    ''' <returns>
    ''' true if the current object is equal to the other parameter; otherwise, false.
    ''' </returns>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As MMElement = TryCast(obj, MMElement)
        If other Is Nothing Then Return False
        ' An element without a parent is never equal to anything, not even to itself, and each
        ' such comparison is reported.
        If other.Parent Is Nothing Then
            Telemetry.SubmitIssue("An element with no parent was found", other)
            Return False
        End If
        Return other.Parent.Equals(Parent) AndAlso Name = other.Name
    End Function

    Friend ReadOnly Property UniqueID As String
        Get
            ' For parent "Year" and element "2020" the ID is "Year.2020". Without a parent it is
            ' ".2020".
            If Parent Is Nothing Then Return "." & _myName
            Return Parent.Name & "." & _myName
        End Get
    End Property

    ''' <summary>
    ''' Serves as a hash function for a particular type. 
    ''' </summary>
    ''' <returns>
    ''' A hash code for the current <see cref="T:System.Object" />.
    ''' </returns>
    Public Overrides Function GetHashCode() As Integer
        Return UniqueID.GetHashCode()
    End Function
End Class

Public Class MMElementDate
    Inherits MMElement
    Public Sub New()
    End Sub

    Private _dateValue As Date
    Public Sub New(Name As Date, Parent As MMDimension)
        ' The name is taken from the date once, at construction. Later DateValue changes do not
        ' rename the element.
        MyBase.New(CStr(Name))
        _dateValue = Name
        Me.Parent = Parent
    End Sub

    Public Property DateValue As Date
        Get
            Return _dateValue
        End Get
        Set(value As Date)
            ' Assigning the current value records no undo step.
            If _dateValue <> value Then
                Dim oldDate = _dateValue
                _dateValue = value
                RaisePropertyChanged("DateValue")
                Dim r As New ModelMaker.Undoable(Of Date)($"{NameOf(MMElementDate)}.{NameOf(DateValue)}", AddressOf UndoRedoDateValue, AddressOf UndoRedoDateValue, oldDate, value)
                ModelMaker.UndoManager.Instance.Add(r)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Like the setter, undo and redo raise PropertyChanged.
    ''' </summary>
    Private Sub UndoRedoDateValue(state As Date)
        _dateValue = state
        RaisePropertyChanged("DateValue")
    End Sub
End Class

<Serializable>
Public Class MMElementNumeric
    Inherits MMElement

    Public Sub New()
    End Sub

    Public Sub New(Name As Integer, Parent As MMDimension)
        ' The name is the integer as text, for example 5 gives "5". Later NumericValue changes do
        ' not rename the element.
        MyBase.New(CStr(Name))
        _numericValue = Name
        Me.Parent = Parent
    End Sub

    Private _numericValue As Integer
    Public Property NumericValue As Integer
        Get
            Return _numericValue
        End Get
        Set(value As Integer)
            ' Assigning the current value records no undo step.
            If _numericValue <> value Then
                Dim oldNumber = _numericValue
                _numericValue = value
                RaisePropertyChanged("NumericValue")
                Dim r As New ModelMaker.Undoable(Of Integer)($"{NameOf(MMElementNumeric)}.{NameOf(NumericValue)}", AddressOf UndoRedoNumericValue, AddressOf UndoRedoNumericValue, oldNumber, value)
                ModelMaker.UndoManager.Instance.Add(r)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Like the setter, undo and redo raise PropertyChanged.
    ''' </summary>
    Private Sub UndoRedoNumericValue(state As Integer)
        _numericValue = state
        RaisePropertyChanged("NumericValue")
    End Sub
End Class


Public Class CalmetoElementInvalidException
    Inherits Exception
    Public Sub New(errorMessage As String)
        MyBase.New(errorMessage)
    End Sub
End Class
