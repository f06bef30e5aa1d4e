''' <summary>
''' Lists the HTTP request methods, with AUTO as the first member.
''' </summary>
Public Enum HttpMethod As Integer
    AUTO
    [GET]
    POST
    PUT
    PATCH
    MERGE
    DELETE
    HEAD
End Enum
