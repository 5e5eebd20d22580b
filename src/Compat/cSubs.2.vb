' Defines three public parameterless routines with empty bodies, so calling them does nothing.
Option Explicit On
Imports System.Reflection
Namespace LibLorbeto.Compat
Public Module cSubs
	Public Sub BusyMouse()
	End Sub
	Public Sub BusyBGMouse()
	End Sub
	Public Sub NormalMouse()
    End Sub
End Module
End Namespace
