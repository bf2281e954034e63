Option Strict On
Option Explicit On

Imports System
Imports VB = Microsoft.VisualBasic
Imports brivoVia

' This is where all the strings to put on the screen should go.
' The rational is to be easy to translate and find.
' In the future, we may simply read from an ini file, or a file or something that
' a translator can deal with easily.
'
' Note that the reason this is implemented as a top level module is so
' at any time we can change it from reading/writing to variables to reading/writing
' from somewhere else. Then you don't have to chg all the places where the routines
' are called from.
Friend Module Translations
    'Our global instance of a resource manager
    Dim objRM As ResourceManager

    Dim bAlreadyCalled As Boolean = False
    ''' <summary>
    ''' Creates the resource manager on first call and returns the same one until PurgeRM. A Nothing
    ''' manager or any error is treated as fatal.
    ''' </summary>
    Public Function gRM() As ResourceManager

        On Error GoTo ErrorHandler

        ' Objective is to only run this once per application run
        If Not bAlreadyCalled Then
            InitialiseAppProperties()
            Dim objFactoryMethods As FactoryMethods
            objFactoryMethods = New FactoryMethods
            objRM = objFactoryMethods.GetResourceManagerUseINI(gsSATELLITE_DLL_FILESTEM)

            If objRM Is Nothing Then
                InternalError("Could not create resource manager. Will not be able to load resouces. Program stopping")
                HandleFatalError()
            End If
            ' Set only after creation, so a later call does not build a second manager.
            bAlreadyCalled = True
        End If

        gRM = objRM
        Exit Function

ErrorHandler:
        MsgBox("Error when reading resource DLL. Program stopping." & vbCrLf & _
              Err.Number & ", " & Err.Description & vbCrLf & _
              "Translations.gRM")
        HandleFatalError()
    End Function
    ''' <summary>
    ''' The next gRM call builds a new manager. References already taken from gRM keep the old one.
    ''' </summary>
    Public Sub PurgeRM()
        ' Purges the current resource manager so a fresh one gets initialised
        ' at next use (makes sure current data language is used)

        ' Entirely for use by QUADPlus, which doesn't want to get a translated gRM at startup
        ' currently others want to find the translated string on programstart (but will probably change)
        ' and to avoid hanging onto old translation programatically just ensure the translation
        ' is found upon demand

        Try
            bAlreadyCalled = False
            objRM = Nothing
        Catch
            MsgBox("Error when reading resource DLL. Program stopping." & vbCrLf & _
              Err.Number & ", " & Err.Description & vbCrLf & _
              "Translations.gRM")
            HandleFatalError()
        End Try
    End Sub


End Module
