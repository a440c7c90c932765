' Stand-in for stdole's IPictureDisp, the picture that Office's command bars and ribbon take. Its
' one member is the bitmap's handle, an IntPtr since handles are 64 bits wide here; a host draws
' it with Image.FromHbitmap.
Namespace stdole
    Public Interface IPictureDisp
        ReadOnly Property Handle As System.IntPtr
    End Interface
End Namespace
