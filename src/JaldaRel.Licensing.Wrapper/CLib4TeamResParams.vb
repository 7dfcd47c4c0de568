''' <summary>
''' Carries three text values to or from unmanaged code in declared field order, so native code
''' finds them at fixed offsets.
''' </summary>
<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure CLib4TeamResParams
    ''' <summary>
    ''' BStr marshals each string as a length-prefixed COM string rather than a plain character
    ''' pointer.
    ''' </summary>
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strFileDescription As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strComments As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strLegalCopyright As String
End Structure
