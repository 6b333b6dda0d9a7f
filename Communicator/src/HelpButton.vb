''' <summary>
''' Declares structures that mirror the Win32 NCCALCSIZE_PARAMS and RECT layouts so native window
''' data can be marshaled.
''' </summary>
Module HelpButton

    Public Structure NCCALCSIZE_PARAMS
        ''' <summary>
        ''' Field order and sizes must match the native layout, or marshaled data lands in the wrong
        ''' fields.
        ''' </summary>
        Dim rect0 As RECT
        Dim rect1 As RECT
        Dim rect2 As RECT
        Dim lppos As IntPtr

    End Structure
    Public Structure RECT
        Dim Left As Int32
        Dim Top As Int32
        Dim Right As Int32
        Dim Bottom As Int32
    End Structure

End Module
