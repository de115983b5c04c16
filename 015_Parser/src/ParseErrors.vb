' Diagnostic records for the parser: ParseError stores a message, a numeric code and a location
' (line, column, position, length), all fixed at construction and exposed through read-only
' properties. ParseErrors is a plain list of them with no members of its own, and both classes are
' marked Serializable.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic

<Serializable()>
Public Class ParseErrors
  Inherits System.Collections.Generic.List(Of ParseError)

End Class

<Serializable()>
Public Class ParseError
  Implements FenbeRo.IParseError

  Private m_message As String

  Private m_code As Integer
  Private m_line As Integer
  Private m_col As Integer
  Private m_pos As Integer
  Private m_length As Integer

  Public ReadOnly Property Code As Integer Implements FenbeRo.IParseError.Code
    Get
      Return m_code
    End Get
  End Property

  Public ReadOnly Property Line As Integer Implements FenbeRo.IParseError.Line
    Get
      Return m_line
    End Get
  End Property

  Public ReadOnly Property Column As Integer
    Get
      Return m_col
    End Get
  End Property

  Public ReadOnly Property Position As Integer
    Get
      Return m_pos
    End Get
  End Property

  Public ReadOnly Property Length As Integer
    Get
      Return m_length
    End Get
  End Property

  Public ReadOnly Property Message As String Implements FenbeRo.IParseError.Message
    Get
      Return m_message
    End Get
  End Property

  ''' <summary>
  ''' Message only; the code and every location field stay 0.
  ''' </summary>
  Public Sub New(ByVal message As String)
    m_message = message
  End Sub

  ''' <summary>
  ''' Location comes from pNode.Token: line is passed as 0, and StartPos fills both column and
  ''' position, so on this path column holds the same start offset as position.
  ''' </summary>
  Public Sub New(message As String, type As Integer, pNode As ParseNode)
    Me.New(message, type, 0, pNode.Token.StartPos, pNode.Token.StartPos, pNode.Token.Length)
  End Sub

  Public Sub New(ByVal message As String, code As Integer, line As Integer, col As Integer, pos As Integer, length As Integer)
    m_message = message
    m_code = code
    m_line = line
    m_col = col
    m_pos = pos
    m_length = length
  End Sub

End Class
