''' <summary>
''' An unset WorkbookType reads as MMRA, since its value is 0.
''' </summary>
Public Enum WorkbookType
   MMRA = 0
   MZM = 1
   URA = 2
End Enum
