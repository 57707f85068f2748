Option Compare Text

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic


''' <summary>
''' Funções de SQL Para VBA
''' </summary>
<Guid("AAA00961-AA05-AA92-AAAA-000000000208")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)> Public Class VBASQL
    Private Const m_sStarter As String = "-"
    Private Const m_sCurrent As String = "{Current}"

    <ComRegisterFunction()>
    Friend Shared Sub Register(ByVal t As Type)
        Call RegistrationHelper.DeleteOldVersionKeys("AAA00961-AA05-AA92-AAAA-000000000208")
    End Sub

    ''' <summary>
    ''' Acrescenta ao SQL uma condição (LIKE ou =) para o campo caso exista um valor
    ''' </summary>
    ''' <param name="SQL">Variável passada por Referência</param>
    ''' <param name="sField">Nome do Campo</param>
    ''' <param name="Value">Valor do Campo</param>
    ''' <param name="Numeric">Caso o tipo do campo seja Numérico</param>
    Public Sub WhereAppen(ByRef SQL As String, ByVal sField As String, ByVal Value As Object, Optional ByVal Numeric As Boolean = False)

        ' SQL is left unchanged when Value is Nothing, DBNull, blank after trimming, or
        ' non-numeric for a numeric field.
        Try

            If Value Is Nothing Then Exit Sub
            If IsDBNull(Value) Then Exit Sub
            If Trim(Value.ToString) = "" Then 'Valor obrigatório
                Exit Sub
            End If
            If Numeric AndAlso Not IsNumeric(Value) Then Exit Sub

            ' AND is added only when SQL already holds text. For example, calls with ("Nome",
            ' "Ana") and ("Id", 5, True) give "( [Nome] LIKE '*Ana*') AND ( [Id] =5)".
            If SQL <> "" Then SQL = SQL & " AND "

            If Numeric Then
                SQL &= "( [" & sField & "] =" & Value.ToString & ")"
                Exit Sub
            End If

            ' Single quotes are doubled so the value stays inside the literal, and the *
            ' wildcards on both sides make this a contains-match.
            SQL &= "( [" & sField & "] LIKE '*" & Replace(Value.ToString, "'", "''") & "*')"


        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
        End Try

    End Sub

    ''' <summary>
    ''' Retorna parte de um comando SQL para Junção externa para o Acess
    ''' </summary>
    ''' <param name="dbPath">Local do Banco de dados</param>
    ''' <param name="Pwd">Senha</param>
    Public Function InClauseAccess(ByVal dbPath As String, ByVal Pwd As String) As String
        Try
            ' The password and path are placed inside the brackets as given. The result starts
            ' with a space and ends with ";".
            InClauseAccess = " IN '' [MS Access;PWD=" & Pwd & ";DATABASE=" & dbPath & "];"
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna parte de um comando SQL para Junção externa para ODBC
    ''' </summary>
    ''' <param name="ConnectionString">String de Conexão</param>
    Public Function InClauseODBC(ByVal ConnectionString As String) As String
        Try
            ' Same shape as InClauseAccess, with the connection string passed through
            ' unchanged; on error this returns "" where InClauseAccess returns Nothing.
            InClauseODBC = " IN '' [ODBC;" & ConnectionString & "];"
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Retorna uma string de conexão estável para o MS Access via JET
    ''' </summary>
    ''' <param name="db_Path">Local do Banco de dados</param>
    ''' <param name="Pwd">Senha</param>
    Public Function MSAccessConnectionStringByJet(ByVal db_Path As String, ByVal Pwd As String) As String
        Try
            Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db_Path & ";Jet OLEDB:Database Password=" & Pwd & ";"
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Retorna uma string de conexão estável para o MS Access via ODBC
    ''' </summary>
    ''' <param name="db_Path">Local do Banco de dados</param>
    ''' <param name="Pwd">Senha</param>
    Public Function MSAccessConnectionStringByODBC(ByVal db_Path As String, ByVal Pwd As String) As String
        Try
            ' %db% is replaced first, then %Pwd%. The driver name in braces must match an ODBC
            ' driver installed on the machine.
            Return Replace(Replace("Provider=MSDASQL.1;Persist Security Info=False;DBQ=%db%;Driver={Driver do Microsoft Access (*.mdb)};DriverId=25;FIL=MS Access;MaxBufferSize=2048;MaxScanRows=8;PageTimeout=5;SafeTransactions=0;Threads=3;UID=admin;Pwd=%Pwd%;UserCommitSync=Yes;", "%db%", db_Path), "%Pwd%", Pwd)
        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Corre a data BACKWARDS a partir do dia 1
    ''' </summary>
    ''' <param name="nYear">Ano</param>
    ''' <param name="nMonth">Mês</param>
    ''' <param name="nDay">Dia</param>
    Public Sub DateFix(ByRef nYear As Integer, ByRef nMonth As Integer, ByRef nDay As Integer)
        ' Each adjustment runs at most once, so only offsets within one month are corrected.
        ' For example, (2024, 1, 0) becomes (2023, 12, 31), and (2023, 12, 32) becomes (2024,
        ' 1, 1).
        Try
            ' A day below 1 borrows the previous month's days; before January that is December's 31.
            If nDay < 1 Then 'BACKWARDS A PARTIR DO DIA 1
                nMonth = nMonth - 1
                nDay = nDay + If(nMonth < 1, 31, Date.DaysInMonth(nYear, nMonth))
            End If

            If nMonth < 1 Then
                nMonth = nMonth + 12
                nYear = nYear - 1
            End If

            Dim nDaysInAMonth As Integer

            Select Case nMonth
                Case 1, 3, 5, 7, 8, 10, 12
                    nDaysInAMonth = 31
                Case 2
                    ' February has 29 days whenever the year is divisible by 4.
                    If nYear Mod 4 = 0 Then
                        nDaysInAMonth = 29
                    Else
                        nDaysInAMonth = 28
                    End If
                Case Else
                    nDaysInAMonth = 30
            End Select

            ' The length is taken after the month was corrected, so it belongs to the month
            ' the day now falls in.
            If nDay > nDaysInAMonth Then
                nDay = nDay - nDaysInAMonth
                nMonth = nMonth + 1
            End If

            If nMonth > 12 Then
                nMonth = nMonth - 12
                nYear = nYear + 1
            End If

        Catch ex As System.Exception
            If ErrMsg(ex) Then Stop
        End Try
    End Sub

End Class
