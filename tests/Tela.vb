Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: TestFramework("Testes.Tela", "Testes")>

''' <summary>
''' xunit's own framework, which opens the X display once, before any test runs. Under Mono the
''' display opened after the database's first connections fails now and then (Could not open
''' display), and then every test that opens a form fails with it.
''' </summary>
Public Class Tela
    Inherits XunitTestFramework

    Public Sub New(ByVal mensagens As IMessageSink)
        MyBase.New(mensagens)
        Dim aberta As Boolean = Windows.Forms.SystemInformation.MenuAccessKeysUnderlined
    End Sub

End Class
