Imports Windows.Services.Store

Partial Module StoreLicense

    ''' <summary>
    ''' The Store context, created once. On Windows a desktop app also hands the context its
    ''' owner window (IInitializeWithWindow) so that Store dialogs open over it; the stand-in
    ''' context shows no dialogs, so there is nothing to initialise here.
    ''' </summary>
    Private Function GetContext(ownerHandle As IntPtr) As StoreContext
        If _context Is Nothing Then
            _context = StoreContext.GetDefault()
        End If
        Return _context
    End Function

End Module
