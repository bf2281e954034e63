' Stand-in for the VB6 run-time type library VBRUN: the window-state constant the program passes on.
Namespace VBRUN

    Public Enum FormWindowStateConstants
        vbNormal = 0
    End Enum

End Namespace
