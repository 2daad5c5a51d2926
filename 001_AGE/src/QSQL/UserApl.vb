' Resolves a user's rights on a form and applies them to controls. GetRotina reads save and delete
' rights from a templated query and falls back to GetAcesso when that query returns no rows.
' GetAcesso runs a dynamic pivot that yields Inclui, Exclui, Le and one column per configured
' button, normalises the row and copies the three flags into the Acessocls. SetAcesso then enables
' controls from that row, and FormAcessos reduces it to a yes/no answer.
Namespace QSQL
Public Class UserApl
    Public Sub GetRotina(nApl As Integer, FName As String, nUser As Integer, ByRef Classe As AGEClass.Acessocls)
        If Classe Is Nothing Then Classe = New AGEClass.Acessocls
        Dim sql As String
        Dim tmp_qry As AGEClass.QueryAcesso
        tmp_qry = New AGEClass.QueryAcesso
        sql = tmp_qry.QueryAcess
        sql = sql.Replace(":APLNr:", nApl).Replace(":FormName:", "'" & FName & "'").Replace(":UserNr:", nUser)
        ' These are reset first, so a right with no matching row stays 0.
        Classe.Gravar = 0
        Classe.Excluir = 0
        Dim dt As DataTable = AUTIOSQL.RetDataTable(sql, Nothing, Nothing, 1, False, False)
        ' No menu (APLcls.APLNr is never set) or no Gravar/Excluir rows: the form's own rights.
        If dt.Rows.Count = 0 Then GetAcesso(nApl, FName, nUser, Classe) : Return
        For Each dr As DataRow In dt.Rows
            Select Case True
                Case dr("SubRotina").ToString.ToLower = "gravar"
                    ' Math.Abs turns a stored -1 into 1, and a later row with the same SubRotina
                    ' overwrites an earlier one.
                    Classe.Gravar = Math.Abs(dr("Acessa"))
                Case dr("SubRotina").ToString.ToLower = "excluir"
                    Classe.Excluir = Math.Abs(dr("Acessa"))
            End Select
        Next
    End Sub
    Public Function GetAcesso(nApl As Integer, FName As String, nUser As Integer, ByRef Classe As AGEClass.Acessocls) As DataRow
        If Classe Is Nothing Then Classe = New AGEClass.Acessocls
        ' The form name needs two levels of escaping. fForm goes straight into a literal, so ' is
        ' doubled once. fFormQ sits inside the @query literal, so O'X becomes O''''X, which reads
        ' O''X inside @query and O'X when it executes.
        Dim fForm As String = Replace(FName, "'", "''")
        Dim fFormQ As String = Replace(FName, "'", "''''")
        Dim sql As New Text.StringBuilder(1024)
        With sql
            .AppendLine("Declare @cols NVARCHAR(MAX), @query NVARCHAR(MAX);")
            ' STUFF drops the leading comma from the FOR XML PATH concatenation, giving for
            ' example [Save],[Print]. When there are no buttons, @cols is NULL or empty and the
            ' else branch runs.
            .AppendLine("Set @cols = STUFF((SELECT DISTINCT ','+QUOTENAME(button) FROM apluser au")
            .AppendLine(" left join Aplicacao ap On ap.APLNR=au.APLNr And Not ap.button Is Null")
            .AppendLine($" where au.usernr={nUser} And ap.form='{fForm}' And ap.apl='{ETL.[Global].keyApl}'")
            .AppendLine(" For Xml PATH(''),TYPE).value('.', 'nvarchar(max)'), 1, 1, '');")
            .AppendLine("if not @cols='' Begin ")
            .AppendLine("Set @query = 'SELECT Inclui,Exclui,Le,'+@cols+' from (SELECT au.Inclui,au.Exclui,au.le,Button,le Ler")
            .AppendLine(" FROM apluser au left join Aplicacao ap On ap.APLNR=au.APLNr")
            .AppendLine($" where au.usernr={nUser} And ap.apl=''{ETL.[Global].keyApl}'' And ap.form=''{fFormQ}'')x")
            .AppendLine($" pivot (max(Ler) for button in ('+@cols+')) p';{vbCr} end")
            .AppendLine("else Begin ")
            .AppendLine("Set @query = 'SELECT Inclui,Exclui,Le from (SELECT au.Inclui,au.Exclui,au.Le")
            .AppendLine(" From apluser au left Join Aplicacao ap On ap.APLNR=au.APLNr And ap.Button Is Null")
            .AppendLine($"Where au.usernr={nUser} And ap.apl =''{ETL.[Global].keyApl}'' And ap.form=''{fFormQ}'')x';{vbCr} end ")
            .AppendLine("execute(@Query)")
        End With

        Dim dt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(sql.ToString, ETL.[Global].SQLConnect)
            da.Fill(dt)
        End Using

        Dim dr As DataRow
        Select Case True
            Case dt Is Nothing
                dt = New DataTable
                dt.Columns.Add("Inclui", GetType(Integer))
                dt.Columns.Add("Exclui", GetType(Integer))
                dt.Columns.Add("Le", GetType(Integer))
                dr = dt.NewRow
                dr("Inclui") = 0
                dr("Exclui") = 0
                dr("Le") = 0
            Case dt.Rows.Count = 0
                ' With no rights rows, a detached zeroed row is returned; it stays tied to dt, so
                ' SetAcesso can still check its columns.
                dr = dt.NewRow
                dr("Inclui") = 0
                dr("Exclui") = 0
                dr("Le") = 0
            Case Else
                dr = dt.Rows(0)
        End Select
        ' Null cells become 0 and the rest their absolute value, so button columns end as 0 or
        ' positive numbers that SetAcesso converts to Boolean.
        For Each col As DataColumn In dt.Columns
            If IsDBNull(dr(col.ColumnName)) Then
                dr(col.ColumnName) = 0
            Else
                dr(col.ColumnName) = Math.Abs(dr(col.ColumnName))
            End If
        Next

        Classe.Gravar = dr("Inclui")
        Classe.Excluir = dr("Exclui")
        Classe.Ler = dr("Le")
        Return dr
    End Function
    Public Sub SetAcesso(drAcesso As DataRow, Ctrls() As Control)
        For Each ctrl As Control In Ctrls
            ' A control whose Name matches no pivoted button column is disabled. With a matching
            ' column, 0 disables the control and any nonzero value enables it.
            If drAcesso.Table.Columns(ctrl.Name) IsNot Nothing Then
                ctrl.Enabled = drAcesso(ctrl.Name)
            Else
                ctrl.Enabled = False
            End If
        Next
    End Sub
    Public Shared Function FormAcessos(FormName As String) As Boolean
        Dim fn As New AGE.QSQL.UserApl
        Dim aces As New AGEClass.Acessocls
        Dim dr As DataRow = fn.GetAcesso(AGEClass.APLcls.APLNr,
                                         FormName,
                                         CInt(AGEDeclares.EPC.UserNr),
                                         aces)
        ' This is True once any of read, save or delete is granted.
        Return (dr IsNot Nothing) And ((aces.Ler + aces.Gravar + aces.Excluir) > 0)
    End Function
End Class
End Namespace
