' Stand-in for the author's common library (_Comunes), which is not in this repository: only the
' member that cLvLnk calls. It is compiled into LvLnk by src/LvLnk.vbproj.
Namespace Global._Comunes

    Public Class cUtilCadena

        ''' <summary>
        ''' True para Nothing y para la cadena vacia
        ''' </summary>
        Public Shared Function IsNull(ByVal Cadena As String) As Boolean
            Return String.IsNullOrEmpty(Cadena)
        End Function

    End Class

End Namespace
