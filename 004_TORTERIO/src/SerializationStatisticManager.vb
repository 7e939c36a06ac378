' Counts how often each Type has been reported, keeping a per-type tally in a dictionary that is
' created empty in the constructor. Add(Of T) forwards to Add(Type), which inserts a zero entry on
' first sight and then increments it; Reset empties the tally for reuse.
Imports System
Imports System.Collections.Generic

''' <summary>
''' Kan göra logginformation för deserialiserade objekt
''' </summary>
''' <remarks></remarks>
Public Class SerializationStatisticManager
  Implements IConvertible

  Private m_TypesDeserialized As Dictionary(Of Type, Integer)
  ''' <summary>
  ''' Returns the live dictionary, not a copy, so callers see later counts and Reset, and can change
  ''' the tally themselves.
  ''' </summary>
  Public ReadOnly Property TypesDeserialized As Dictionary(Of Type, Integer)
    Get
      Return m_TypesDeserialized
    End Get
  End Property

  Public Sub New()
    m_TypesDeserialized = New Dictionary(Of Type, Integer)
  End Sub

  Public Sub Reset()
    ' Clears entries in place, so references taken from TypesDeserialized stay valid and show an
    ' empty tally.
    m_TypesDeserialized.Clear()
  End Sub

  Public Sub Add(Of T)()
    ' The type argument is resolved to its Type object, so Add(Of String)() and
    ' Add(GetType(String)) update the same entry.
    Add(GetType(T))
  End Sub

  Public Sub Add(ByVal t As Type)
    ' A type seen for the first time is stored with 0 and the shared increment below lifts it to
    ' 1; a second Add for it makes 2.
    If Not m_TypesDeserialized.ContainsKey(t) Then
      m_TypesDeserialized.Add(t, 0)
    End If

    m_TypesDeserialized(t) += 1
  End Sub

  Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode

  End Function

  Public Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean

  End Function

  Public Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte

  End Function

  Public Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar

  End Function

  Public Function ToDateTime(provider As IFormatProvider) As Date Implements IConvertible.ToDateTime

  End Function

  Public Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal

  End Function

  Public Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble

  End Function

  Public Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16

  End Function

  Public Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32

  End Function

  Public Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64

  End Function

  Public Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte

  End Function

  Public Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle

  End Function

  Public Overloads Function ToString(provider As IFormatProvider) As String Implements IConvertible.ToString

  End Function

  Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType

  End Function

  Public Function ToUInt16(provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16

  End Function

  Public Function ToUInt32(provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32

  End Function

  Public Function ToUInt64(provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64

  End Function
End Class
