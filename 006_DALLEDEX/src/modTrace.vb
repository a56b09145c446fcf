''' <summary>
''' Holds category name constants shared within this assembly.
''' </summary>
Module modTrace
   Friend Const gcsCatagory As String = "T4RTDServer"
   Friend Const gcsWarningCatagory As String = "Warning"
   Friend Const gcsTimingCatagory As String = "Timing"
End Module
