''' <summary>
''' Web publication state: pending is 1, published is 2.
''' </summary>
Public Enum eEstadoWeb
    PendientePublicacion = 1
    Publicado = 2

End Enum
