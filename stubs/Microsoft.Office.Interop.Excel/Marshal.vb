' Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject, which throws on Mono for
' every object that is not a real COM object, as the Excel stand-in's objects are. It stands in the
' global namespace, where src/excel.vb finds it before its Imports.

''' <summary>
''' Releases what the jobs acquired from Excel.
''' </summary>
Public Module Marshal
    ''' <summary>
    ''' Hands a real COM object on to System.Runtime.InteropServices.Marshal; a stand-in object has
    ''' nothing to release.
    ''' </summary>
    Public Function ReleaseComObject(o As Object) As Integer
        If System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function
End Module
