Module modGlobalVariables
    ' Size of the user fields that hold a field or grouping name.
    Public Const SIZENAME As Integer = 50
End Module
