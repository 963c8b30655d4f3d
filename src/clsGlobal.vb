''' <summary>
''' Results that clsDataBase's fill functions return.
''' </summary>
Public Class clsGlobal
    Public Enum ControlResults
        SUCCESSFUL
        FILL_ERROR
    End Enum
End Class
