' Reads printing settings through the Commander's default-entry lookup and supplies a branch logo
' as an iTextSharp image. BuscaLogo treats the file at the given path as a cache: when the file is
' absent, TryGetLogoBase64 decodes the logo stored in the branch table, and BuscaLogo saves it
' there as JPEG before loading it.
Option Compare Text

Imports System.IO
Imports CentralDranolix.Net
Imports System.Drawing.Imaging

Public Module BuscaEtiquetaConfig

    Public Function ImprimirNomeFantasiaConfig(byFilial As Integer, byCommander As Commander, byConnection As Connection) As Boolean
        ImprimirNomeFantasiaConfig = False

        Dim strConfig As String

        ' The key is the branch code padded to seven digits followed by the setting name, e.g.
        ' branch 12 gives 0000012ImprimirNomeFantasia.
        strConfig = byCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ImprimirNomeFantasia", byConnection)

        ' Any stored value other than empty or 0 turns the option on.
        If strConfig <> "" And strConfig <> "0" Then
            ImprimirNomeFantasiaConfig = True
        End If
    End Function

    Public Function EtiquetaModoMeiaFolhaA4(byCommander As Commander, byConnection As Connection) As Boolean
        Return ValNull(byCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", byConnection), "**") = 1
    End Function

    Public Function BuscaLogo(byFilial As Integer, byCaminhoLogo As String, byConnection As Connection) As iTextSharp.text.Image
        If System.IO.File.Exists(byCaminhoLogo) Then
            BuscaLogo = iTextSharp.text.Image.GetInstance(byCaminhoLogo)
        Else
            Dim img As Image
            img = TryGetLogoBase64(byFilial, byConnection)
            Try
                ' When no Base64 logo is stored, img is Nothing, so this call throws and the catch
                ' returns Nothing instead of an image.
                img.Save(byCaminhoLogo, ImageFormat.Jpeg)
            Catch ex As Exception
                Return Nothing
            End Try
            BuscaLogo = iTextSharp.text.Image.GetInstance(byCaminhoLogo)
        End If
    End Function

    Public Function TryGetLogoBase64(byFilial As Integer, byConnection As Connection) As Image
        Dim rst As New Recordset
        rst.Open("SELECT NFeLogotipoBase64 FROM CRP0001..Filial WHERE Codigo = " & byFilial, byConnection, True)
        If ValNull(rst.Fields("NFeLogotipoBase64"), "") <> "" Then
            TryGetLogoBase64 = Image.FromStream(New MemoryStream(Convert.FromBase64String(rst.Fields("NFeLogotipoBase64"))))
        Else
            TryGetLogoBase64 = Nothing
        End If
    End Function

End Module
