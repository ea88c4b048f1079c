Namespace Entidades.Comunes
    ''' <summary>
    ''' The audit tables store the operation's first letter.
    ''' </summary>
    Public Enum OperacionesAuditorias
        Insert
    End Enum
End Namespace
