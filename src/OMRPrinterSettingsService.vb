Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Printing
Imports System.Text.Json
