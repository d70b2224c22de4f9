Imports System.Environment

''' <summary>
''' Module-level, so one handler is shared by all callers; it stays Nothing until some code assigns
''' it.
''' </summary>
Module modGlobalVariables
    'enthält das globale Objekt zur Erfassung und Anzeige
    'interner Fehler
    Public PWBOError As PWID.Interfaces.IQuaneVelErrorHandler
   
End Module
