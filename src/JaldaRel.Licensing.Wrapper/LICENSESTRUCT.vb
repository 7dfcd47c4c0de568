''' <summary>
''' Lays out a product ID string and eight 32-bit integers in declared order for exchange with
''' unmanaged code.
''' </summary>
<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure LICENSESTRUCT
    ''' <summary>
    ''' The ID crosses the boundary as a COM BSTR.
    ''' </summary>
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strProductID As String
    ''' <summary>
    ''' Each Integer field is four bytes wide in the native layout.
    ''' </summary>
    Public nLicenseType As Integer
    Public nLicenseNumber As Integer
    Public nLicenseNumber2 As Integer
    Public nSizeLimit As Integer
    Public nStartDate As Integer
    Public nDuration As Integer
    Public nMinVersion As Integer
    Public nMaxVersion As Integer
End Structure
