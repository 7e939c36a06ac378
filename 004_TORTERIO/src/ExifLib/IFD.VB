Namespace ExifLib

Public Enum IFD
    IFD0 = 0
    EXIF = 1
    GPS = 2
End Enum

End Namespace
