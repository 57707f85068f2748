''' <summary>
''' Text encodings exposed to COM; every value is zero or negative.
''' </summary>
<Runtime.InteropServices.ComVisible(True)>
Public Enum Encoding
    Unicode = 0
    ASCII = -1
    UTF7 = -7
    UTF8 = -8
    UTF32 = -32
End Enum
