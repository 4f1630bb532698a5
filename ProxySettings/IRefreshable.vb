''' <summary>
''' Contract for objects whose state can be reloaded by calling Refresh.
''' </summary>
Friend Interface IRefreshable
    Sub Refresh()
End Interface
