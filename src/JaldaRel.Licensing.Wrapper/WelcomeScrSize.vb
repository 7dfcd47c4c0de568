''' <summary>
''' Holds four 32-bit integers, laid out in declared order, for exchange with unmanaged code.
''' </summary>
<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure WelcomeScrSize
    Public nX As Integer
    Public nY As Integer
    Public nCx As Integer
    Public nCy As Integer
End Structure
