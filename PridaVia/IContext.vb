' Defines what the main window needs from a linked program: settings and handler slots to fill,
' display, selection control, and printing a template with progress.
Option Explicit On
Option Infer On
Public Interface IContext
    Property ApplicationSettings As AEShared.absApplicationSettings
    Property LogfileHandler As AEShared.absKLogFile
    Property TemplateHandler As AEShared.absTemplates
    Property Company As AEShared.absCompany
    Sub Show()
    Function Selected() As Boolean
    Sub SelectAll()
    Sub DeSelectAll()
    Sub PrintOut(TemplatePath As String, ByRef pProgress As frmProgress)
End Interface
