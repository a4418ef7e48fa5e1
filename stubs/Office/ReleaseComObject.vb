' Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject, part of the Office
' stand-in. Mono's own refuses every object that is not a COM object, and there is no COM here:
' MsExcel hands it the Office stand-in's objects, which hold nothing to release. Compiled into
' ADONet, where a type in the project's own source wins over mscorlib's of the same name, so
' MsExcel.vb's calls reach it; being Friend, it is seen nowhere else.
Namespace Global.System.Runtime.InteropServices

    Friend NotInheritable Class Marshal
        ''' <summary>Returns the count of references left, which is always 0.</summary>
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class

End Namespace
