' Keeps a target object and its Type as private fields of this partial form.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.CompilerServices

Partial Public Class ControlPropertiesForm

    Private _TargetObject As Object
    Private _TargetType As Type

End Class
