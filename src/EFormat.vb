''' <summary>
''' Output format codes exposed to COM; the numbers don't follow declaration order.
''' </summary>
<Runtime.InteropServices.ComVisible(True)>
Public Enum EFormat
    Html = 3
    CommaSeparatedValue = 4
    Rtf = 2
    Text = 0
    UnicodeText = 1
End Enum
