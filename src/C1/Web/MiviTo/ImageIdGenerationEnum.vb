Option Explicit On
Option Strict On 

Namespace C1.Web.MiviTo
    ' Image ID uniqueness scope
    Public Enum ImageIdGenerationEnum
        Unique
        Application
    End Enum
End Namespace
