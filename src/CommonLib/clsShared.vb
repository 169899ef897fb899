' Shared helpers of the program; RequestXmlTransformation creates one and calls no member yet.
Public Class clsShared
End Class
