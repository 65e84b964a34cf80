Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices

<ProgId("HPLib_NET.HPLib")> Public Class HPLib
	
	'***************************************************************************
	
	'    Program Doc...
	
	'        System: 6700
	
	'   Date of SCO: 04/01/98
	
	'***************************************************************************
	
	Public ReadOnly Property Convert() As ConvLib
		Get
			' This reads the same LibMain.ConvLib as Globals_Renamed.ConvLib, so both routes
			' return whatever that one member holds.
			Convert = LibMain.ConvLib
		End Get
	End Property
	
	Private Sub Class_Initialize_Renamed() 'UPGRADE_NOTE: Class_Initialize was upgraded to Class_Initialize_Renamed.
		' VB6 ran LibMain's Sub Main when the DLL was loaded; in .NET the first entry object runs it.
		If LibMain.ConvLib Is Nothing Then LibMain.Main()
	End Sub

	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed() 'UPGRADE_NOTE: Class_Terminate was upgraded to Class_Terminate_Renamed.
		
	End Sub
End Class
