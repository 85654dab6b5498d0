Option Compare Text

Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports Microsoft.VisualBasic.CompilerServices
Imports MimeKit
Imports Newtonsoft.Json
Imports RestSharp

Partial Public Class NFE
    Public Function ProcurarURL(ByVal byURLs As String, ByVal byPesquisa As String) As String
        ProcurarURL = "http://"
        ' Option Compare Text makes the key match case-insensitive; the first match wins.
        Dim lInicioPesquisa As Integer = InStr(byURLs, byPesquisa, CompareMethod.Text)
        If lInicioPesquisa > 0 Then
            ' The search starts at the key itself, so this finds the line break closing the key's
            ' own line.
            Dim lFinalPesquisa As Integer = InStr(lInicioPesquisa, byURLs, vbCrLf, CompareMethod.Text)
            If lFinalPesquisa > 0 Then
                ' E.g. key "X=" in "X=abc" & vbCrLf gives "abc".
                ProcurarURL = Mid$(byURLs, lInicioPesquisa + Len(byPesquisa), lFinalPesquisa - lInicioPesquisa - Len(byPesquisa))
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a UTC offset string; a blank byFusoHorario gives "-03:00", or "-02:00" when
    ''' byHorarioVerao is nonzero.
    ''' </summary>
    Private Function FusoHorario(ByVal byHorarioVerao As Byte, ByVal byFusoHorario As String) As String
        ' This default is also returned when byFusoHorario is non-blank but not exactly six
        ' characters long.
        FusoHorario = "-03:00"
        If Trim(byFusoHorario) = "" Then
            If byHorarioVerao = 0 Then
                FusoHorario = "-03:00"
            Else
                FusoHorario = "-02:00"
            End If
        ElseIf Len(byFusoHorario) = 6 Then
            FusoHorario = byFusoHorario
            ' A supplied zone is shifted only when byHorarioVerao is exactly 1, while the blank
            ' branch shifts on any nonzero value.
            If byHorarioVerao = 1 Then
                Dim lCalculo As Long = CLng(Mid$(byFusoHorario, 2, 2))
                lCalculo = lCalculo - 1
                ' Sign and minutes are kept and the hours drop by one, so "-03:00" becomes
                ' "-02:00".
                FusoHorario = Mid(byFusoHorario, 1, 1) & Format(lCalculo, "00") & Mid$(byFusoHorario, 4, 3)
            End If
        End If
    End Function

End Class
