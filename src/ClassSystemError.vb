Imports System.Threading

Public Class ClassSystemError
    Friend IsError As Boolean
    Friend ErrorTime As DateTime
    Friend SystemType As String
    Friend Group As String
    Friend Category As String
    Friend Message As String
    Friend PreviousMessages As New System.Collections.Hashtable
    Private LastID As String = ""

    Public Sub New(NewIsError As Boolean, NewErrorTime As DateTime, NewSystemType As String, NewGroup As String,
                   NewCategory As String, NewMessage As String, NewMessageID As Integer,
                   ForcePrevMessage As Boolean, KeepInstance As Boolean, KeepInstanceID As String)

        ErrorTime = NewErrorTime
        IsError = NewIsError
        SystemType = NewSystemType
        Group = NewGroup
        Category = NewCategory
        Message = NewMessage

        If IsError Or ForcePrevMessage Then
            SyncLock PreviousMessages.SyncRoot
                'Put message into collection so all clients can get the message, not only the client
                'that received this message via the API.
                If KeepInstance Then
                    PreviousMessages.Add(KeepInstanceID, New ClassSystemMessage(ErrorTime, Message))
                    LastID = KeepInstanceID
                Else
                    'Putting NewMessageID directly into hash table as an object int/object/s casts it
                    'back to int which doesn't match an int or string as they are different types.
                    PreviousMessages.Add(NewMessageID, New ClassSystemMessage(ErrorTime, Message))
                    LastID = NewMessageID
                End If
            End SyncLock
        End If
    End Sub

    Friend Sub NewMessage(NewIsError As Boolean, NewErrorTime As DateTime, NewMessage As String, NewMessageID As Integer, ForcePrevMessage As Boolean, KeepInstance As Boolean, KeepInstanceID As String)
        ErrorTime = NewErrorTime
        IsError = NewIsError
        Message = NewMessage
        If IsError Or ForcePrevMessage Then
            SyncLock PreviousMessages.SyncRoot
                'Put message into collection so all clients can get the message, not only the client
                'that received this message vai the API.  Allows all clients to see how the communications
                'server is responding to each device.
                If KeepInstance Then
                    LastID = KeepInstanceID
                    If PreviousMessages.Contains(KeepInstanceID) Then
                        PreviousMessages(KeepInstanceID) = New ClassSystemMessage(ErrorTime, Message)
                    Else
                        PreviousMessages.Add(KeepInstanceID, New ClassSystemMessage(ErrorTime, Message))
                    End If
                Else
                    LastID = NewMessageID
                    If PreviousMessages.Contains(NewMessageID) Then
                        PreviousMessages(NewMessageID) = New ClassSystemMessage(ErrorTime, Message)
                    Else
                        'Putting NewMessageID directly into hash table as an object int/object/s casts it
                        'back to int which doesn't match an int or string as they are different types.
                        PreviousMessages.Add(NewMessageID, New ClassSystemMessage(ErrorTime, Message))
                    End If
                End If
            End SyncLock
        End If
    End Sub

    'Return an array of objects to pass back.  Use an array that is nC2 in length
    Friend Function GetPreviousMessages() As Object
        Dim Value As ClassSystemMessage
        Dim ErrorTime As New ArrayList
        Dim Message As New ArrayList
        Dim EnumValues As New ArrayList
        Dim RetVal() As Object

        Dim DictionaryEntryObject As DictionaryEntry

        SyncLock PreviousMessages.SyncRoot
            For Each de In PreviousMessages
                'The DictionaryEntry entry defined below doesn't like when the value
                'is equal to nothing (??).
                DictionaryEntryObject = CType(de, DictionaryEntry)
                With DictionaryEntryObject
                    If Not (.Key = LastID) Then
                        Value = .Value
                        ErrorTime.Add(Value.ErrorTime)
                        Message.Add(Value.Message)
                    End If
                End With
            Next
        End SyncLock

        'Only return values the client.  The client doesn't send ones it has back.
        'This helps limit the number of values sent back.
        ReDim RetVal(ErrorTime.Count * 2 - 1)
        For cnt = 0 To ErrorTime.Count - 1
            RetVal(cnt * 2) = ErrorTime(cnt)
            RetVal(cnt * 2 + 1) = Message(cnt)
        Next

        Return RetVal

    End Function
End Class

Public Class ClassSystemErrorData
    Friend IsError As Boolean
    Friend LogType As Integer
    Friend ErrorTime As DateTime = Date.Now
    Friend SystemType As String
    Friend Group As String
    Friend Category As String
    Friend Message As String
    Friend MessageID As Integer
    Friend ForcePrevMessage As Boolean
    Friend KeepInstance As Boolean
    Friend KeepInstanceID As String

    Public Sub New(NewLogType As Integer, NewIsError As Boolean, NewSystemType As String, NewGroup As String,
                   NewCategory As String, NewMessage As String, NewMessageID As Integer,
                   NewForcePrevMessage As Boolean, NewKeepInstance As Boolean, NewKeepInstanceID As String)

        LogType = NewLogType
        IsError = NewIsError
        SystemType = NewSystemType
        Group = NewGroup
        Category = NewCategory
        Message = NewMessage
        MessageID = NewMessageID
        ForcePrevMessage = NewForcePrevMessage
        KeepInstance = NewKeepInstance
        KeepInstanceID = NewKeepInstanceID

    End Sub
End Class

'Because of warning for writing to CollectionSyncRoot, you must use another collection to lock the first.
Public Class ClassSystemMessage
    Friend ErrorTime As DateTime
    Friend Message As String

    Public Sub New(NewErrorTime As DateTime, NewMessage As String)
        ErrorTime = NewErrorTime
        Message = NewMessage
    End Sub
End Class
