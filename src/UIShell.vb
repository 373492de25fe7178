Imports System.Drawing.Drawing2D
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization

#Region "Shared enumerations"


#End Region


#Region "Utilities"

#End Region


#Region "ProjectSurfaceControl"

#End Region


#Region "ShellForm"

#End Region


#Region "RichMenuForm"

#End Region
