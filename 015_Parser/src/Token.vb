Option Explicit On
Option Strict On

Imports System.Xml.Serialization

''' <summary>
''' One scanned token, or the range of a rule node. Positions are offsets into the scanned input,
''' end exclusive: Length = EndPos - StartPos.
''' </summary>
<Serializable()>
Public Class Token
  Private m_startPos As Integer
  Private m_endPos As Integer
  Private m_text As String
  Private m_value As Object
  Private m_skipped As List(Of Token)

  <XmlAttribute()>
  Public Type As TokenType

  Public Property StartPos As Integer
    Get
      Return m_startPos
    End Get
    Set(value As Integer)
      m_startPos = value
    End Set
  End Property

  Public Property EndPos As Integer
    Get
      Return m_endPos
    End Get
    Set(value As Integer)
      m_endPos = value
    End Set
  End Property

  Public ReadOnly Property Length As Integer
    Get
      Return m_endPos - m_startPos
    End Get
  End Property

  Public Property Text As String
    Get
      Return m_text
    End Get
    Set(value As String)
      m_text = value
    End Set
  End Property

  ''' <summary>
  ''' Whitespace stepped over just before this token, so callers can rebuild the source spacing.
  ''' </summary>
  Public Property Skipped As List(Of Token)
    Get
      Return m_skipped
    End Get
    Set(value As List(Of Token))
      m_skipped = value
    End Set
  End Property

  Public Property Value As Object
    Get
      Return m_value
    End Get
    Set(value As Object)
      m_value = value
    End Set
  End Property

  Public Sub New()
    Me.New(0, 0)
  End Sub

  Public Sub New(ByVal start As Integer, ByVal endPos As Integer)
    Type = TokenType._UNDETERMINED_
    m_startPos = start
    m_endPos = endPos
    m_text = ""
    m_value = Nothing
  End Sub

  ''' <summary>
  ''' Only grows the range, e.g. [3,5] merged with [1,4] gives [1,5].
  ''' </summary>
  Public Sub UpdateRange(ByVal token As Token)
    If token.StartPos < m_startPos Then m_startPos = token.StartPos
    If token.EndPos > m_endPos Then m_endPos = token.EndPos
  End Sub

  Public Overrides Function ToString() As String
    If m_text IsNot Nothing Then
      Return Type.ToString() & " '" & m_text & "'"
    Else
      Return Type.ToString()
    End If
  End Function
End Class
