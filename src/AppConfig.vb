' Defines one shared file-dialog filter that limits project files to .xlsx workbooks.
Option Strict On
Option Explicit On
Option Infer Off

Public Module AppConfig
    Public Const ProjectFileFilter As String = "Excel projects (*.xlsx)|*.xlsx"

End Module
