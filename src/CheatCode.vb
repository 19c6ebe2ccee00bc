''' <summary>
''' One cheat of the cheat list: a value forced into WRAM while it is enabled.
''' </summary>
Public Class CheatCode
    Public Property Name As String
    ''' <summary>
    ''' The code as shown and saved, for example "7E0012 00FF".
    ''' </summary>
    Public Property CodeString As String
    ''' <summary>
    ''' Zero-based byte offset from the start of WRAM.
    ''' </summary>
    Public Property Address As Integer
    Public Property Value As Byte()
    Public Property IsEnabled As Boolean
End Class
