''' <summary>
''' Attribute whose flag, true by default, retornaAtributos reads as the required setting.
''' </summary>
Public Class Obrigatorio
    Inherits System.Attribute

    Public propriedadeObrigatoria As Boolean = True

End Class
