''' <summary>
''' Marks this assembly, whose Resources.resx holds the module's error messages, for R_GetError.
''' </summary>
Public Class Resources_Dummy_Class
End Class
