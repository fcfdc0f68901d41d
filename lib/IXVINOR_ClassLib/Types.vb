' Types of the library that the add-on imports without using a member of them.
Public Class Statics
End Class
Public Class clsParams
End Class
Public Class Enumerations
End Class
Public Class XMLItem
End Class
Public Class ModelItem
End Class
Public Class IXVINOR_Tools
End Class
Public Class IXVINORTools
End Class
Public Class IXVINOR_DAO_Tools
End Class
Public Class clsMG2SOBJ
End Class
