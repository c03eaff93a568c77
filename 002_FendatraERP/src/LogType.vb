''' <summary>
''' Tipo de registro gravado no log de atividades (FuncoesAuxiliares.gravaLog): Exception em
''' vermelho, Warning em amarelo, Information sem destaque.
''' </summary>
Friend Enum LogType
    Information
    Warning
    Exception
End Enum
