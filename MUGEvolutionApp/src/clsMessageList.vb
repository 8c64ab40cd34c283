''' <summary>
''' clsMessage pairs a message id with a unique id. clsMessageList stores such records in a
''' Collection keyed by MessageId, so records can be removed by id or walked by zero-based position.
''' </summary>
Public Class clsMessage

    Private m_MessageId As String
    Private m_UniqueId As String

    Public Property MessageId() As String
        Get
            MessageId = m_MessageId
        End Get
        Set(ByVal Value As String)
            m_MessageId = Value
        End Set
    End Property

    Public Property UniqueId() As String
        Get
            UniqueId = m_UniqueId
        End Get
        Set(ByVal Value As String)
            m_UniqueId = Value
        End Set
    End Property
End Class

Public Class clsMessageList

    Private m_List As Collection

    Public Sub New()
        m_List = New Microsoft.VisualBasic.Collection()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = m_List.Count
        End Get
    End Property

    Public Sub AddRec(ByRef Msg As clsMessage)
        ' MessageId is the collection key, so adding a second record with the same id raises an
        ' error.
        m_List.Add(Msg, Msg.MessageId)
    End Sub

    Public Sub RemoveRec(ByRef MessageId As String)
        m_List.Remove(MessageId)
    End Sub

    ''' <summary>
    ''' Walks the collection counting from zero and returns Nothing when Index is negative or past
    ''' the end.
    ''' </summary>
    Public Function GetRecByIndex(ByRef Index As Integer) As clsMessage
        Dim Item As clsMessage
        Dim Item2 As clsMessage
        Dim iIdx As Integer

        Item = Nothing

        iIdx = 0
        For Each Item2 In m_List
            If iIdx = Index Then
                Item = Item2
                Exit For
            End If
            iIdx = iIdx + 1
        Next Item2

        GetRecByIndex = Item

        Item = Nothing

    End Function

End Class
