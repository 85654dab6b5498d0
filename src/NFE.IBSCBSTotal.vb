' Builds an XML fragment of tax totals for one Movimento row and declares two supporting types.
' The function runs one query that pulls the Movimento row together with each of its
' MovimentoTributo groups. It then appends tags to a single string, in order, mostly through
' TagAdiciona, passing a TagTipo value each time. NFeServer is a holder of string settings with no
' behaviour of its own. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Imports CentralDranolix.Net
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports MessagingToolkit.Barcode
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Drawing.Printing
Imports System.Web

Partial Public Class NFE


    ''' <summary>
    ''' Builds the totals fragment for one Movimento row: ISTot when the selective tax is
    ''' positive, then IBSCBSTot, followed by vNFTot when that total is positive.
    ''' </summary>
    Function IS_IBS_CBS_Total(ByVal byControle As Double) As String
        Dim Cmd = ""
        Dim rs As New Recordset
        ' Each tax group comes from its own OUTER APPLY, so a missing MovimentoTributo row gives
        ' NULL columns instead of removing the Movimento row. The aliases prefix each column with
        ' its group so that the five pairs of vIBS/vCBS stay distinct in rs.Fields.
        Dim sql = "SELECT Movimento.vNFTot, IBSCBS.vBC AS IBSCBS_vBC, IBSCBS.vIBSMun AS IBSCBS_vIBSMun, IBSCBS.vIBSUF AS IBSCBS_vIBSUF, IBSCBS.vIBS AS IBSCBS_vIBS, IBSCBS.vCBS AS IBSCBS_vCBS, IBSCBS.vIS,"
        sql &= " Mono.vIBS AS Mono_vIBS, Mono.vCBS AS Mono_vCBS, MonoReten.vIBS AS MonoReten_vIBS, MonoReten.vCBS AS MonoReten_vCBS, MonoRet.vIBS AS MonoRet_vIBS, MonoRet.vCBS AS MonoRet_vCBS,"
        sql &= " IBSCBSDif.vIBS vIBSDif, IBSCBSDif.vCBS vCBSDif"
        sql &= " FROM Movimento"
        sql &= " OUTER APPLY (SELECT vBC, vIBSMun, vIBSUF, vIBS, vCBS, vIS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'IBSCBS') AS IBSCBS"
        sql &= " OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'Mono') AS Mono"
        sql &= " OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'MonoReten') AS MonoReten"
        sql &= " OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'MonoRet') AS MonoRet"
        sql &= " OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'IBSCBSDif') AS IBSCBSDif"
        sql &= " WHERE Movimento.Controle = " & byControle


        rs.Open(sql, dbNFE, True, 0, 10, 0, "")


        ' The selective tax is added to IBS/CBS, so a positive vIS writes ISTot before the
        ' IBSCBSTot group, not instead of it.
        If DranolixHelpers.ValNull(rs.Fields("vIS"), "**") > 0 Then
            Cmd &= "<ISTot>"
            TagAdiciona(Cmd, "vIS", DranolixHelpers.ValNull(rs.Fields("vIS"), "**"), TagTipo.Decimal_0, "", 2)
            Cmd &= "</ISTot>"
        End If
            ' IBSCBSTot has no condition around it, so it is written even when every value is
            ' NULL. Most fields pass through ValNull with "**" as the fallback for NULL.
            Cmd &= "<IBSCBSTot>"
            TagAdiciona(Cmd, "vBCIBSCBS", DranolixHelpers.ValNull(rs.Fields("IBSCBS_vBC"), "**"), TagTipo.Decimal_0, "", 2)

            ' The XML order is the order of the appends below: the state subgroup, then the
            ' municipal subgroup, then the combined vIBS. Moving a line therefore reorders the
            ' output.
            Cmd &= "<gIBS>"
            Cmd &= "<gIBSUF>"
            ' Only the state subgroup takes its deferred amount from the IBSCBSDif group. ValNull
            ' with 0 turns a missing group into 0 here, while the municipal vDif is written as the
            ' constant "0".
            TagAdiciona(Cmd, "vDif", fCommander.ValNull(rs.Fields("vIBSDif"), 0), TagTipo.Decimal_0, "", 2)
            ' vDevTrib, vCredPres and vCredPresCondSus are written as constant zeros throughout,
            ' so each subgroup still carries every child tag.
            TagAdiciona(Cmd, "vDevTrib", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vIBSUF", DranolixHelpers.ValNull(rs.Fields("IBSCBS_vIBSUF"), "**"), TagTipo.Decimal_0, "", 2)
            Cmd &= "</gIBSUF>"
            Cmd &= "<gIBSMun>"
            TagAdiciona(Cmd, "vDif", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vDevTrib", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vIBSMun", DranolixHelpers.ValNull(rs.Fields("IBSCBS_vIBSMun"), "**"), TagTipo.Decimal_0, "", 2)
            Cmd &= "</gIBSMun>"
            TagAdiciona(Cmd, "vIBS", DranolixHelpers.ValNull(rs.Fields("IBSCBS_vIBS"), "**"), TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vCredPres", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vCredPresCondSus", "0", TagTipo.Decimal_0, "", 2)
            Cmd &= "</gIBS>"
            Cmd &= "<gCBS>"
            ' Uses the same deferred-value rule as the state IBS. A missing IBSCBSDif row yields
            ' 0.
            TagAdiciona(Cmd, "vDif", fCommander.ValNull(rs.Fields("vCBSDif"), 0), TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vDevTrib", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vCBS", DranolixHelpers.ValNull(rs.Fields("IBSCBS_vCBS"), "**"), TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vCredPres", "0", TagTipo.Decimal_0, "", 2)
            TagAdiciona(Cmd, "vCredPresCondSus", "0", TagTipo.Decimal_0, "", 2)
            Cmd &= "</gCBS>"
            ' gMono is emitted when any one of the six monophasic values is positive, and then all
            ' six tags are written, including zero or NULL siblings. For example, with Mono_vIBS =
            ' 0 and MonoRet_vCBS = 1.5 the group appears with all six tags. Or, not OrElse, means
            ' all six conditions are evaluated.
            If (fCommander.ValNull(rs.Fields("Mono_vIBS"), "**") > 0) Or
            (fCommander.ValNull(rs.Fields("Mono_vCBS"), "**") > 0) Or
            (fCommander.ValNull(rs.Fields("MonoReten_vIBS"), "**") > 0) Or
            (fCommander.ValNull(rs.Fields("MonoReten_vCBS"), "**") > 0) Or
            (fCommander.ValNull(rs.Fields("MonoRet_vIBS"), "**") > 0) Or
            (fCommander.ValNull(rs.Fields("MonoRet_vCBS"), "**") > 0) Then
                Cmd &= "<gMono>"
                TagAdiciona(Cmd, "vIBSMono", fCommander.ValNull(rs.Fields("Mono_vIBS"), "**"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(Cmd, "vCBSMono", fCommander.ValNull(rs.Fields("Mono_vCBS"), "**"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(Cmd, "vIBSMonoReten", fCommander.ValNull(rs.Fields("MonoReten_vIBS"), "**"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(Cmd, "vCBSMonoReten", fCommander.ValNull(rs.Fields("MonoReten_vCBS"), "**"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(Cmd, "vIBSMonoRet", fCommander.ValNull(rs.Fields("MonoRet_vIBS"), "**"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(Cmd, "vCBSMonoRet", fCommander.ValNull(rs.Fields("MonoRet_vCBS"), "**"), TagTipo.Decimal_0, "", 2)
                Cmd &= "</gMono>"
            End If
            Cmd &= "</IBSCBSTot>"
        ' A zero or NULL vNFTot leaves the tag out entirely.
        If DranolixHelpers.ValNull(rs.Fields("vNFTot"), "**") > 0 Then
            TagAdiciona(Cmd, "vNFTot", DranolixHelpers.ValNull(rs.Fields("vNFTot"), "**"), TagTipo.Decimal_0, "", 2)
        End If
        ' The result has no enclosing root element, so it must be placed inside an element by the
        ' caller.
        Return Cmd
    End Function

    ''' <summary>
    ''' Each property only stores and returns its backing field, with no validation. Every value is
    ''' Nothing until it is set.
    ''' </summary>
    Public Class NFeServer

        Dim m_Server As String
        Dim m_UF As String
        Dim m_ID As String
        Dim m_Versao As String
        Dim m_Modelo As String
        Dim m_Ambiente As String
        Dim m_URL As String
        Dim m_Classe As String

        Property Server As String
            Get
                Return m_Server
            End Get
            Set
                m_Server = Value
            End Set
        End Property

        Property UF As String
            Get
                Return m_UF
            End Get
            Set
                m_UF = Value
            End Set
        End Property

        Property ID As String
            Get
                Return m_ID
            End Get
            Set
                m_ID = Value
            End Set
        End Property

        Property Versao As String
            Get
                Return m_Versao
            End Get
            Set
                m_Versao = Value
            End Set
        End Property

        Property Modelo As String
            Get
                Return m_Modelo
            End Get
            Set
                m_Modelo = Value
            End Set
        End Property

        Property Ambiente As String
            Get
                Return m_Ambiente
            End Get
            Set
                m_Ambiente = Value
            End Set
        End Property

        Property URL As String
            Get
                Return m_URL
            End Get
            Set
                m_URL = Value
            End Set
        End Property

        Property Classe As String
            Get
                Return m_Classe
            End Get
            Set
                m_Classe = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Backed by Byte with the values 0, 2 and 3, so no named member exists for 1. The function
    ''' above passes Decimal_0 with 2 as the last argument for every tag it writes.
    ''' </summary>
    Public Enum TagTipo As Byte
        Decimal_0 = 0
        Texto_2 = 2
        Data_Hora_3 = 3
    End Enum

End Class
