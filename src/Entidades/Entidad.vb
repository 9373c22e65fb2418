' Empty base type required by BaseReglas.CargaLista's generic constraint.
Namespace Entidades
Public Class Entidad

End Class
End Namespace
