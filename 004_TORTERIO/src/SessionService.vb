Imports System.ComponentModel

''' <summary>
''' Event data for SessionService changes. Handlers may write the Result properties, but
''' SessionService never reads them back after raising the event.
''' </summary>
Public Class SessionValueChangedEventArgs
    Inherits EventArgs

    Private m_Sender As String

    Public ReadOnly Property Sender As String
        Get
            Return m_Sender
        End Get
    End Property

    Private m_Key As String

    Public ReadOnly Property Key As String
        Get
            Return m_Key
        End Get
    End Property

    Private m_OldValue As Object
    Public ReadOnly Property OldValue As Object
        Get
            Return m_OldValue
        End Get
    End Property

    Private m_NewValue As Object
    Public ReadOnly Property NewValue As Object
        Get
            Return m_NewValue
        End Get
    End Property

    Private m_TimeStamp As DateTime
    Public ReadOnly Property TimeStamp As DateTime
        Get
            Return m_TimeStamp
        End Get
    End Property

    Private _ResultBool As Boolean
    Public Property ResultBool As Boolean
        Get
            Return _ResultBool
        End Get
        Set(value As Boolean)
            _ResultBool = value
        End Set
    End Property

    Private _ResultString As String
    Public Property ResultString As String
        Get
            Return _ResultString
        End Get
        Set(value As String)
            _ResultString = value
        End Set
    End Property

    Private _ResultUserObject As Object
    Public Property ResultUserObject As Object
        Get
            Return _ResultUserObject
        End Get
        Set(value As Object)
            _ResultUserObject = value
        End Set
    End Property

    ''' <summary>
    ''' With this constructor Sender stays Nothing.
    ''' </summary>
    Public Sub New(Key As String, OldValue As Object, NewValue As Object)
        m_Key = Key
        m_OldValue = OldValue
        m_NewValue = NewValue
        ' TimeStamp is the local time when the args were built, which is the moment the change
        ' is raised.
        m_TimeStamp = Now()
    End Sub
    Public Sub New(Sender As String, Key As String, OldValue As Object, NewValue As Object)
        m_Sender = Sender
        m_Key = Key
        m_OldValue = OldValue
        m_NewValue = NewValue
        m_TimeStamp = Now()
    End Sub
End Class

''' <summary>
''' Shared store for the whole process. InitializeService must run before Get, Set or Remove,
''' otherwise m_SessionData is Nothing and these calls throw.
''' </summary>
Public Class SessionService
    'Speicher für Session-Daten
    Private Shared m_SessionData As Dictionary(Of String, Object)

    ''' <summary>
    ''' Initiiert den SessionService. Sollte in jedem Mainloop des Programms mindestens 1x vorkommen.
    ''' </summary>
    Public Shared Sub InitializeService()
        ' Calling this again drops every stored value, and no SessionValueChanged event is
        ' raised for the lost entries.
        m_SessionData = New Dictionary(Of String, Object)
    End Sub
    ''' <summary>
    ''' Liest einen Wert aus dem Speicher aus
    ''' </summary>
    ''' <param name="Key">Schlüssel</param>
    ''' <returns>Wert</returns>
    Public Overloads Shared Function [Get](ByVal Key As String) As Object
        If m_SessionData.ContainsKey(Key) = False Then Return Nothing
        Return m_SessionData(Key)
    End Function
    ''' <summary>
    ''' Liest einen Wert aus dem Speicher aus, ist im Audruck noch kein Wert gespeichert, wird der DefaultValue für Key gesichert und zurückgegeben
    ''' </summary>
    ''' <param name="Key">Schlüssel</param>
    ''' <param name="DefaultValue">Standadrdwert</param>
    ''' <returns>Wert</returns>
    Public Overloads Shared Function [Get](ByVal Key As String, ByVal DefaultValue As Object) As Object
        ' Storing the default here raises no SessionValueChanged event, unlike Set.
        If m_SessionData.ContainsKey(Key) = False Then
            m_SessionData.Add(Key, DefaultValue)
            Return DefaultValue
        End If
        Return m_SessionData(Key)
    End Function
    ''' <summary>
    ''' Speichert einen Wert in den Session-Speicher. Besitzt der Wert schon einen Eintrag, wird dieser überschreiben
    ''' </summary>
    ''' <param name="Key">Schlüssel</param>
    ''' <param name="Value">Wert</param>
    Public Overloads Shared Sub [Set](ByVal Key As String, ByVal Value As Object)
        ' Listeners receive the literal sender "Unkown" for changes made through this
        ' overload.
        [Set]("Unkown", Key, Value)
    End Sub
    ''' <summary>
    ''' Speichert einen Wert in den Session-Speicher. Besitzt der Wert schon einen Eintrag, wird dieser überschreiben
    ''' </summary>
    ''' <param name="Key">Schlüssel</param>
    ''' <param name="Value">Wert</param>
    Public Overloads Shared Sub [Set](ByVal Sender As String, ByVal Key As String, ByVal Value As Object)
        Dim OldValue As Object = Nothing

        ' For a new key OldValue stays Nothing, so listeners cannot tell a new key from one
        ' that held Nothing.
        If m_SessionData.ContainsKey(Key) = False Then
            m_SessionData.Add(Key, Value)
        Else
            OldValue = m_SessionData(Key)
            m_SessionData(Key) = Value
        End If
        ' Raised on every call, even when the new value equals the old one.
        OnValueChanged(New SessionValueChangedEventArgs(Sender, Key, OldValue, Value))
    End Sub

    ''' <summary>
    ''' Entfernt einen Wert aus dem Session-Speicher
    ''' </summary>
    ''' <param name="Key">Schlüssel</param>
    Public Shared Sub Remove(ByVal Key As String)
        ' The change to Nothing is announced before deletion. For a missing key, Set first
        ' adds it and raises the event with OldValue Nothing, then it is removed again.
        [Set](Key, Nothing)
        m_SessionData.Remove(Key)
    End Sub
    Private Shared Sub OnValueChanged(ByVal e As SessionValueChangedEventArgs)
        ' The sender argument is always Nothing. Handlers must use e.Sender to see who made
        ' the change.
        If SessionValueChangedEvent IsNot Nothing Then RaiseEvent SessionValueChanged(Nothing, e)
    End Sub

    Public Shared Event SessionValueChanged As SessionValueChangedEventHandler
End Class
