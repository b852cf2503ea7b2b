''' <summary>
''' One product record, in the same field order as each comma-separated status line.
''' </summary>
Public Structure appver
    Dim sn As Integer
    Dim name As String
    Dim version As String
    Dim installed As Boolean
    Dim path As Integer
    Dim isObsolete As Boolean
    Dim descr As String
End Structure
