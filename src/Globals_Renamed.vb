Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices

''' <summary>
''' Gives COM callers one object through which they reach both the ConvLib and the HPLib held by
''' LibMain.
''' </summary>
<ProgId("Globals_Renamed_NET.Globals_Renamed")> Public Class Globals_Renamed
	
	'***************************************************************************
	
	'    Program Doc...
	
	'        System: 6700
	
	'   Date of SCO: 08/31/96
	
	'***************************************************************************
	
	Public ReadOnly Property ConvLib() As ConvLib
		Get
			' No instance is created here. Each read returns whatever LibMain.ConvLib holds at
			' that moment.
			ConvLib = LibMain.ConvLib
		End Get
	End Property
	
	Public ReadOnly Property HP() As HPLib
		Get
			HP = LibMain.HP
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
