''' <summary>
''' A cell connected to a server: TopicID for RTD, Topic and Item for DDE.
''' </summary>
Friend Interface IRDTopic

    Property TopicID As Integer
    Property Value As Object
    Property Topic As String
    Property Item As String
    Property Connected As Boolean

    Sub SetDdeValue(value As String)
    Sub SetInitialDdeValue(value As String)
    Sub SetInitialValue(value As Object)

End Interface
