' Helper routines for preparing NFe data. They strip formatting or accents from text, compute a
' modulo 11 check digit over a 43- or 44-digit key, and read formatting and required settings from
' a set of attribute objects. novaTag decides from a property's type whether it needs its own
' nested element. tamanhoXML measures a document by saving it to a file and deleting it. The
' routines share no state and can be called in any order.
Imports System.Reflection

Public Module funcoesNfe

    ''' <summary>
    ''' Removes dots, dashes, slashes, parentheses and spaces, so "12.345.678/0001-90" becomes
    ''' "12345678000190"; a Nothing argument throws because Replace is called on it.
    ''' </summary>
    Public Function removeFormatacao(ByVal texto As String) As String
        Dim textoSemFormatacao As String
        textoSemFormatacao = ""
        textoSemFormatacao = texto.Replace(".", "")
        textoSemFormatacao = textoSemFormatacao.Replace("-", "")
        textoSemFormatacao = textoSemFormatacao.Replace("/", "")
        textoSemFormatacao = textoSemFormatacao.Replace("(", "")
        textoSemFormatacao = textoSemFormatacao.Replace(")", "")
        textoSemFormatacao = textoSemFormatacao.Replace(" ", "")
        Return textoSemFormatacao

    End Function

    ''' <summary>
    ''' Starts from en-US culture, format "###0.00" and not required. Each Formato found replaces
    ''' both culture and format, and each Obrigatorio sets the flag, so the last one of a kind in
    ''' the array wins.
    ''' </summary>
    Public Sub retornaAtributos(ByVal obj() As Object, ByRef cultura As System.Globalization.CultureInfo,
                                ByRef formato As String, ByRef obrigatorio As Boolean)

        cultura = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        formato = "###0.00"
        obrigatorio = False

        For Each met As Object In obj
            If TypeOf met Is Formato Then
                Dim _cultura As String = DirectCast(met, Formato).cultura
                formato = DirectCast(met, Formato).formato
                cultura = System.Globalization.CultureInfo.CreateSpecificCulture(_cultura)
            ElseIf TypeOf met Is Obrigatorio Then
                obrigatorio = DirectCast(met, Obrigatorio).propriedadeObrigatoria
            End If
        Next

    End Sub

    ''' <summary>
    ''' Weights run 4,3,2,9,8,...,2 from the left, so over 43 digits the rightmost digit gets weight
    ''' 2 and weights rise 2 to 9 leftward.
    ''' </summary>
    Public Function modulo11(ByVal chaveNFE As String) As Integer
        Dim base As Integer = 4
        Dim cont As Integer
        Dim mult As Integer
        Dim resultado As Integer = 0
        Dim resto As Integer
        Dim pos As Integer

        If chaveNFE.Length <> 43 Then Throw New Exception("Chave inválida, não é possível calcular o digito verificador: " & chaveNFE.ToString)

        For cont = 0 To chaveNFE.Length - 1
            ' A non-digit character makes Convert.ToInt32 throw a FormatException.
            pos = Convert.ToInt32(chaveNFE.Chars(cont).ToString)
            resultado = resultado + base * pos

            ' Steps the weight down by one, wrapping from 2 back to 9.
            Select Case base
                Case 9
                    base = 8
                Case 8
                    base = 7
                Case 7
                    base = 6
                Case 6
                    base = 5
                Case 5
                    base = 4
                Case 4
                    base = 3
                Case 3
                    base = 2
                Case 2
                    base = 9
            End Select

        Next

        resto = resultado Mod 11
        ' Remainders 0 and 1 give digit 0; otherwise, for example, remainder 3 gives 11 - 3 = 8.
        If resto = 0 Or resto = 1 Then mult = 0 Else mult = 11 - resto

        Return mult

    End Function

    ''' <summary>
    ''' Same weighting as modulo11 but demands 44 characters, so the rightmost digit gets weight 9
    ''' rather than 2.
    ''' </summary>
    Public Function modulo11MDFE(ByVal chaveNFE As String) As Integer
        Dim base As Integer = 4
        Dim cont As Integer
        Dim mult As Integer
        Dim resultado As Integer = 0
        Dim resto As Integer
        Dim pos As Integer

        If chaveNFE.Length <> 44 Then Throw New Exception("Chave inválida, não é possível calcular o digito verificador: " & chaveNFE.ToString)

        For cont = 0 To chaveNFE.Length - 1
            pos = Convert.ToInt32(chaveNFE.Chars(cont).ToString)
            resultado = resultado + base * pos

            Select Case base
                Case 9
                    base = 8
                Case 8
                    base = 7
                Case 7
                    base = 6
                Case 6
                    base = 5
                Case 5
                    base = 4
                Case 4
                    base = 3
                Case 3
                    base = 2
                Case 2
                    base = 9
            End Select

        Next

        resto = resultado Mod 11
        If resto = 0 Or resto = 1 Then mult = 0 Else mult = 11 - resto

        Return mult

    End Function

    ''' <summary>
    ''' Replaces each character found in comAcento with the one at the same index in semAcento, so
    ''' "Ação" becomes "Acao". The two strings must stay equal in length and aligned; º maps to a
    ''' space.
    ''' </summary>
    Public Function TirarAcento(palavra As String) As String
        Dim Resultado As String = ""
        Dim comAcento As String = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇº"
        Dim semAcento As String = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC "

        For i As Integer = 0 To palavra.Length - 1
            If comAcento.IndexOf(Convert.ToChar(palavra.Substring(i, 1))) >= 0 Then
                Dim pos As Integer = comAcento.IndexOf(Convert.ToChar(palavra.Substring(i, 1)))
                Resultado += semAcento.Substring(pos, 1)
            Else
                Resultado += palavra.Substring(i, 1)
            End If
        Next
        Return Resultado
    End Function

    ''' <summary>
    ''' Compares the type's ToString name. String, Int32, Double, Decimal, DateTime and the listed
    ''' Nullable forms return False; any other type, such as a class or list, returns True.
    ''' </summary>
    Public Function novaTag(ByVal propriedade As PropertyInfo) As Boolean

        Select Case propriedade.PropertyType.ToString

            Case "System.String"
                Return False

            Case "System.Int32"
                Return False

            Case "System.Double"
                Return False

            Case "System.Decimal"
                Return False

            Case "System.DateTime"
                Return False

            Case "System.Nullable`1[System.Int32]"
                Return False

            Case "System.Nullable`1[System.DateTime]"
                Return False

            Case "System.Nullable`1[System.Decimal]"
                Return False

            Case "System.Nullable`1[System.Double]"
                Return False

            Case "System.Nullable"
                Return False

            Case Else
                Return True

        End Select

    End Function

    Public Function tamanhoXML(documento As Xml.XmlDocument) As Long

        ' Name comes from the current date and time with "/", ":" and spaces removed, so it is a
        ' relative path in the working directory and its format depends on the current culture.
        Dim arquivo As String = Date.Now.ToString.Replace("/", "").Replace(":", "").Replace(" ", "")

        Try
            documento.Save(arquivo)
            Dim _tamanhoXML As New IO.FileInfo(arquivo)
            Dim tamanho_original As Long = _tamanhoXML.Length
            ' The byte count is read before the file is deleted.
            _tamanhoXML.Delete()

            Return tamanho_original

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Bounds are swapped when reversed; Random.Next excludes the upper bound, so RandomNumber(10)
    ''' returns 0 to 9 and equal bounds return that value.
    ''' </summary>
    Function RandomNumber(ByVal MaxNumber As Integer, Optional ByVal MinNumber As Integer = 0) As Integer
        Dim mRandom As New Random(Date.Now.Millisecond)

        If MinNumber > MaxNumber Then
            Dim t = MinNumber
            MinNumber = MaxNumber
            MaxNumber = t
        End If

        Return mRandom.Next(MinNumber, MaxNumber)

    End Function

    Public Function SepararNota(ByVal vNfeDadosMsg As String) As String
        'Responsável por pegar a string do objeto enviado pela prefeitura separando apenas a
        'NFE
        Dim _inicioArquivo As Integer = vNfeDadosMsg.IndexOf("<NFe")
        ' Counts the characters from "<NFe" to the end. If "<NFe" is absent, IndexOf gives -1 and
        ' Substring throws.
        Dim _TotalString As Integer = vNfeDadosMsg.Length - _inicioArquivo

        ' Drops the last 10 characters. For a 100-character message with "<NFe" at index 20, it
        ' returns 70 characters, from index 20 to 89.
        Return vNfeDadosMsg.Substring(_inicioArquivo, _TotalString - 10)

    End Function

End Module
