Public Class TuTNet_ErrorResponse
    ' PUBLIC OPEN TO USE
    Inherits ErrorResponse

    ''' <summary>
    ''' Outer type 0 with one flag byte, matching ErrorFlagLength. flags must hold exactly one byte.
    ''' </summary>
    Public Sub New(ByVal data As String, ByVal flags As Byte())
        MyBase.New(TuTNet_MessageData.Type, flags, TuTNet_MessageData.ErrorFlagLength, data)
    End Sub

    ' TUTNET USES THIS CONSTRUCTOR, EVERYONE ELSE SHOULD USE ONE SPECIFIC ERROR AS DEFINED IN THIS FILE AND OTHERS
    Protected Sub New(ByVal data As String, ByVal server As Boolean)
        ' Packs the server or client distinction into that single flag byte.
        MyBase.New(TuTNet_MessageData.Type, FlagConverter.GetBytes(New Boolean() {server}, TuTNet_MessageData.ErrorFlagLength), TuTNet_MessageData.ErrorFlagLength, data)
    End Sub
End Class
