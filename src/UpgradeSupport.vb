' Holds single shared instances that the rest of the program reaches through these module-level
' fields.
Option Strict Off
Option Explicit On

Module UpgradeSupport

	Friend Globals_definst As Globals_Renamed = New Globals_Renamed

    ''' <summary>
    ''' Each field's declared type differs from the class constructed to fill it.
    ''' </summary>
    Friend TELTANORKernelGlobals_definst As TELTANORKernel.Globals = New TELTANORKernel.GlobalsClass()
    Friend TELTANORKernelGenLib_definst As TELTANORKernel.GenLib = New TELTANORKernel.GenLibClass()
End Module
