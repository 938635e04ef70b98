''' <summary>
''' Credit note reason types numbered 1 to 13, where each member's value equals the number suffixed
''' to its name, so casting the value yields that code.
''' </summary>
Public Enum ETipoNotaCredito
    [AnulaciónOperación_01] = 1
    [AnulaciónPorErrorEnElRUC_02] = 2
    [CorreccionPorErrorEnLaDeescripcion_03] = 3
    [DescuentoGlobal_04] = 4
    [DescuentoPorItem_05] = 5
    [DevolucionTotal_06] = 6
    [DevolucionPorItem_07] = 7
    [Bonificacion_08] = 8
    [DisminucionEnElValor_09] = 9
    [OtrosConceptos_10] = 10
    [AjustesDeOperacionesDeExportacion_11] = 11
    [AjustesAfectosAlIVAP_12] = 12
    [AjustesMontosFechasDePago_13] = 13

End Enum
