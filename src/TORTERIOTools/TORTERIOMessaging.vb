Namespace TORTERIOTools

''' <summary>
''' Collects the messages that the code reports while a command runs. Each message gets a running
''' id, so a caller can tell from MessagesLastID whether a new message of a type came in. The
''' command reads the collected messages with GetMessages and empties the list with Clear.
''' </summary>
Public Class TORTERIOMessaging

    Public Enum MsgTypes
        Fehler
        Warning
        Info
        All
    End Enum

    Private Class MsgItem
        Public ID As Long
        Public MsgType As MsgTypes
        Public Text As String
    End Class

    Private Shared pMessages As New List(Of MsgItem)
    ' Ids keep counting after Clear, so a new message never gets an id seen before.
    Private Shared pLastID As Long = 0

    ''' <summary>
    ''' Keeps a message with its type, source and, when given, the exception's message.
    ''' ShowDialog and Owner are part of the callers' signature; every caller passes False and
    ''' Nothing, and the messages are shown by the command afterwards, so neither is used here.
    ''' </summary>
    Public Shared Sub MessageAdd(ByVal Message As String, _
                                 ByVal Source As String, _
                                 Optional ByVal ex As Exception = Nothing, _
                                 Optional ByVal MsgType As MsgTypes = MsgTypes.Fehler, _
                                 Optional ByVal ShowDialog As Boolean = False, _
                                 Optional ByVal Owner As Object = Nothing)
        '+++ build the text: type (none for All), message, source, exception
        Dim Text As String = Message
        If MsgType <> MsgTypes.All Then Text = MsgType.ToString & ": " & Text
        If Source IsNot Nothing AndAlso Source.Length > 0 Then Text &= " (" & Source & ")"
        If ex IsNot Nothing Then Text &= " - " & ex.Message

        pLastID += 1
        Dim Item As New MsgItem
        Item.ID = pLastID
        Item.MsgType = MsgType
        Item.Text = Text
        pMessages.Add(Item)
    End Sub

    ''' <summary>
    ''' Id of the last kept message of the type (All: of any type), 0 when there is none.
    ''' </summary>
    Public Shared Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
        Dim ReturnValue As Long = 0
        For Each Item As MsgItem In pMessages
            If MsgType = MsgTypes.All OrElse Item.MsgType = MsgType Then ReturnValue = Item.ID
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Texts of the kept messages of the type (All: of every type), oldest first.
    ''' </summary>
    Public Shared Function GetMessages(ByVal MsgType As MsgTypes) As List(Of String)
        Dim ReturnValue As New List(Of String)
        For Each Item As MsgItem In pMessages
            If MsgType = MsgTypes.All OrElse Item.MsgType = MsgType Then ReturnValue.Add(Item.Text)
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Drops all kept messages.
    ''' </summary>
    Public Shared Sub Clear()
        pMessages.Clear()
    End Sub

End Class
End Namespace
