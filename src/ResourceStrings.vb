''' <summary>
''' The program's strings, keyed by the number each caller passes. GetString and RM read the same
''' table.
''' </summary>
Public Module ResourceStrings
    Private ReadOnly Values As New Dictionary(Of Integer, String) From {
        {281, "Holders.PortClosed.png"},
        {296, "0.0"}, {307, "00000"}, {324, ",yyyy-MM-dd HH:mm:ss"}, {365, ","}, {372, ","}, {381, ","},
        {384, "0.0 °C"},
        {397, "Data"}, {416, "No serial port found."}, {511, "DoubleBuffered"},
        {540, "Row"}, {545, "0"}, {548, "1"}, {551, "2"}, {554, "3"}, {557, "4"}, {560, "5"}, {563, "6"},
        {566, "7"}, {569, "8"}, {572, "9"}, {575, "10"}, {580, "11"}, {585, "12"}, {590, "13"},
        {595, "14"}, {600, "15"},
        {605, "Serial ports found."}, {664, "Find"}, {687, "No serial port found."}
    }

    Public Function GetString(key As Integer) As String
        Return Values(key)
    End Function

    Public Function RM(key As Integer) As String
        Return Values(key)
    End Function
End Module
