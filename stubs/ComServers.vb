' Stand-ins for the Excel and Surfer automation servers, which are not on this machine. There is no
' COM here: CreateObject finds these classes by their ProgId. The program only starts them to see
' whether they answer, and quits them.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Public Sub Quit()
    End Sub
End Class

<ProgId("Surfer.Application")>
Public Class SurferApplication
    Public Sub Quit()
    End Sub
End Class
