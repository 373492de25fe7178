Option Strict On
Option Explicit On
Option Infer Off
