Imports System
Imports MySql.Data.MySqlClient
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Launcher form that checks the client's licence record, compares the local program version with
''' the published one, downloads a newer executable when they differ, and then starts that
''' executable and ends this process.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Set by leitor on every call: True when its connection opened, False when both open attempts
    ''' failed. Callers read it right after leitor.
    ''' </summary>
    Public gconectado As Boolean
    ''' <summary>
    ''' pegandobanco fills sconexaoevritor (primary) and sconexaoevritor1 (fallback). validacliente
    ''' then sets sconexao from the client's record, and leitor and rodacomando use it by default.
    ''' verificaversao fills versaosite, and baixaversao shows it in the title.
    ''' </summary>
    Public vbancolocal, versaosite, sconexao, sconexaoevritor, sconexaoevritor1, sconexaolocal, gsenha As String
    Public gsql As String
    ''' <summary>
    ''' Encrypts and decrypts ASCII text as Base64 with TripleDES, using a key taken from the MD5
    ''' hash of a fixed constant. Both methods reset Key and Mode on the shared provider before each
    ''' use, so neither depends on the other having run first.
    ''' </summary>
    Public Class Crypto
        Private Const key As String = "CHANGE_ME_KEY"
        Private Shared TripleDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Private Shared MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        ''' <summary>
        ''' Gives the 16-byte digest, which TripleDES takes as a key. Characters outside ASCII
        ''' become '?' before hashing.
        ''' </summary>
        Public Shared Function MD5Hash(ByVal value As String) As Byte()
            Dim byteValue As Byte() = System.Text.Encoding.ASCII.GetBytes(value)
            Return MD5.ComputeHash(byteValue)
        End Function
        ''' <summary>
        ''' Any failure shows a message box and returns an empty string. Empty input still encrypts
        ''' to one padded block, so a non-empty result means success.
        ''' </summary>
        Public Shared Function Encrypt(ByVal stringToEncrypt As String) As String
            Try
                TripleDES.Key = MD5Hash(key)
                ' ECB mode needs no IV, so the same key alone is enough for Decrypt to reverse the
                ' result.
                TripleDES.Mode = Security.Cryptography.CipherMode.ECB
                Dim byteString As Byte() = System.Text.Encoding.ASCII.GetBytes(stringToEncrypt)
                Return Convert.ToBase64String(TripleDES.CreateEncryptor().TransformFinalBlock(byteString, 0, byteString.Length))
            Catch ex As Exception
                MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return String.Empty
            End Try
        End Function
        ''' <summary>
        ''' Input that is not valid Base64, or that does not decrypt with valid padding, lands in
        ''' the catch and yields an empty string.
        ''' </summary>
        Public Shared Function Decrypt(ByVal encryptedString As String) As String
            Try
                TripleDES.Key = MD5Hash(key)
                TripleDES.Mode = Security.Cryptography.CipherMode.ECB
                Dim ByteString As Byte() = System.Convert.FromBase64String(encryptedString)
                Return System.Text.Encoding.ASCII.GetString(TripleDES.CreateDecryptor().TransformFinalBlock(ByteString, 0, ByteString.Length))
            Catch ex As Exception
                MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return String.Empty
            End Try
        End Function

    End Class
    Public Sub atualizalocal()

    End Sub
    ''' <summary>
    ''' The progress bar stays hidden until baixaversao starts a download.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.prog1.Visible = False
    End Sub





    ''' <summary>
    ''' A single client is shared by baixaversao and both callbacks. The completion callback
    ''' detaches the handlers so that a later download does not attach them twice.
    ''' </summary>
    Private wc As New System.Net.WebClient
    ''' <summary>
    ''' Shows the form and starts an asynchronous download of the executable into the startup
    ''' folder, replacing any existing copy. Progress goes to prog1, and
    ''' DownloadFileCompletedCallback launches the result.
    ''' </summary>
    Public Sub baixaversao()
        Dim download As New Uri("http://www.evritor.com.br/versao/exec/light2012.exe")
        Me.Visible = True
        Me.prog1.Visible = True
        Me.Text = "Atualizando Sistema - Versão : " & versaosite
        Dim localfile As String = System.Windows.Forms.Application.StartupPath & "\light2012.exe"

        Try
            ' The call returns at once. The events are posted to the UI thread, which is still
            ' running this method, so the handlers below are attached before any of them can run.
            wc.DownloadFileAsync(download, localfile)
            AddHandler wc.DownloadProgressChanged, AddressOf DownloadProgressChangedCallback
            AddHandler wc.DownloadFileCompleted, AddressOf DownloadFileCompletedCallback


        Catch ex As Exception

            ' If the download cannot even start, the existing copy is launched and End terminates
            ' this process.
            Shell(System.Windows.Forms.Application.StartupPath & "\light2012.exe", AppWinStyle.NormalFocus, False)
            End
        End Try
    End Sub
    ''' <summary>
    ''' ProgressPercentage runs from 0 to 100 and is written straight into the bar.
    ''' </summary>
    Private Sub DownloadProgressChangedCallback(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        prog1.Value = e.ProgressPercentage
    End Sub
    ''' <summary>
    ''' On a download error, shows the message and closes the form without launching anything.
    ''' Otherwise starts the new executable and ends.
    ''' </summary>
    Private Sub DownloadFileCompletedCallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        RemoveHandler wc.DownloadProgressChanged, AddressOf DownloadProgressChangedCallback
        RemoveHandler wc.DownloadFileCompleted, AddressOf DownloadFileCompletedCallback
        If e.Error IsNot Nothing Then
            MsgBox(e.Error.Message)
            Me.Close()
            Exit Sub
        End If
        Shell(System.Windows.Forms.Application.StartupPath & "\light2012.exe", AppWinStyle.NormalFocus, False)
        End
    End Sub
    ''' <summary>
    ''' Returns True only when the decrypted first line of chave.ini names an active company row.
    ''' When the primary database answers but has no such row, it returns False without a message.
    ''' An inactive row or two unreachable servers end the program.
    ''' </summary>
    Public Function validacliente() As Boolean

        ' Must run first, because the queries below use the two connection strings it builds.
        pegandobanco()
        Dim reader As MySqlDataReader
        Dim caminhocod As String = System.Windows.Forms.Application.StartupPath & "\chave.ini"
        If File.Exists(caminhocod) Then
            Dim texto, texto1 As String
            Dim stream As FileStream = File.Open(caminhocod, FileMode.OpenOrCreate, FileAccess.Read)
            Dim leitorarquivo As New StreamReader(stream)
            texto = leitorarquivo.ReadLine
            leitorarquivo.Close()
            ' An empty file makes ReadLine return Nothing, and Len(Nothing) is 0, so this falls to
            ' the False branch.
            If Len(texto) > 0 Then
                ' If decryption fails, the message has already been shown and texto1 is "", so the
                ' query looks for an empty company name.
                texto1 = descriptografar(texto)
                'abre banco
                gsql = "select * from empresa where empdes = '" & MySqlHelper.EscapeString(texto1) & "'"
                ' When both open attempts fail, leitor returns Nothing and clears gconectado, so
                ' the reader is used only under the check below.
                reader = leitor(gsql, sconexaoevritor)
                If gconectado = True Then
                    If reader.Read Then
                        If reader.Item("ativo") = True Then
                            validacliente = True
                            ' Builds the connection string that later calls of leitor and
                            ' rodacomando use by default, from the row's servidor, conta and banco
                            ' columns.
                            sconexao = "server=" & reader.Item("servidor") & ";user id=" & reader.Item("conta") & ";password=CHANGE_ME;database=" & reader.Item("banco")
                        Else
                            MsgBox("Contate o Administrador do Sistema")
                            End
                        End If
                    End If
                Else

                    ' The fallback database is queried only when the primary connection could not
                    ' be opened.
                    reader = leitor(gsql, sconexaoevritor1)
                    If gconectado = True Then
                        If reader.Read Then
                            If reader.Item("ativo") = True Then
                                validacliente = True
                                sconexao = "server=" & reader.Item("servidor") & ";user id=" & reader.Item("conta") & ";password=CHANGE_ME;database=" & reader.Item("banco")
                            Else
                                MsgBox("Contate o Administrador do Sistema")
                                End
                            End If
                        Else

                            MsgBox("Contate o Administrador do Sistema")
                            End
                        End If
                        reader.Close()
                    Else
                        ' Neither server could be reached, so the program stops here.
                        MsgBox("Problema de Conexão com a Internet")
                        End
                    End If
                    reader.Close()
                    reader.Dispose()
                End If
                reader.Close()
                reader.Dispose()
            Else
                validacliente = False
                MsgBox("Contate o Administrador do Sistema")
            End If

        Else
            validacliente = False
            MsgBox("Contate o Administrador do Sistema")

        End If


    End Function

    Public Function verificaversao() As Boolean
        Dim versaolocal As String = ""
        Try
            ' A missing or unreadable executable leaves versaolocal as "", so any published
            ' version counts as newer.
            versaolocal = FileVersionInfo.GetVersionInfo(Application.StartupPath & "\light2012.exe").FileVersion
        Catch ex As Exception

        End Try
        Dim path As String
        Dim link As String = "http://www.evritor.com.br/versao/exec/versaoatual.txt"
        path = Application.StartupPath & "\versaoatual.txt"
        Try
            ' Deletes the previous copy first so that a failed download cannot leave an old
            ' version to be read. The error raised when no file exists is ignored.
            Kill(path)
        Catch ex As Exception

        End Try
        Try

            My.Computer.Network.DownloadFile(link, path)

        Catch ex As Exception
            ' Marks the download as failed. The mark survives only if no file exists below, and it
            ' makes the method report up to date.
            versaosite = "99999"
        End Try

        If File.Exists(path) Then
            Dim sr As New StreamReader(path)
            versaosite = sr.ReadLine
            sr.Close()
        End If
        verificaversao = True
        If Len(versaosite) > 0 And versaosite <> "99999" Then
            If LCase(versaosite) <> LCase(versaolocal) Then
                Me.Text = "Aguarde, Atualizando a Versão do Sistema"
                verificaversao = False

            End If
        Else
            verificaversao = True
        End If

    End Function
    ''' <summary>
    ''' Reads the six connection settings by position (children 0 to 5 of "controle") from a remote
    ''' XML file. Any failure, such as no network, a missing node or fewer than six children,
    ''' replaces all six with built-in defaults, so the values are never a mix of both sources.
    ''' </summary>
    Public Sub pegandobanco()
        Dim xmlDoc As New Xml.XmlDocument
        Dim strhost, strhostevritor, vbanco, vbancoevritor, vconta, vsenha, vcontaevritor, vsenhaevritor, servidor As String
        Dim Link As String
        Dim clientes As Xml.XmlNodeList
        Dim clientes1 As Xml.XmlNodeList
        Link = "http://www.evritor.com.br/versao/controle/controlesistema.xml"
        Try

            xmlDoc.Load(Link)
            clientes = xmlDoc.SelectSingleNode("controle").ChildNodes
            strhostevritor = clientes(0).InnerText
            vbancoevritor = clientes(1).InnerText
            vcontaevritor = clientes(2).InnerText
            strhost = clientes(3).InnerText
            vbanco = clientes(4).InnerText
            vconta = clientes(5).InnerText
        Catch ex As Exception

            strhostevritor = "mysql.evritor.com.br"
            vbancoevritor = "evritor11"
            vcontaevritor = "evritor11"
            strhost = "mysql.evritor.com.br"
            vbanco = "evritor12"
            vconta = "evritor12"
        End Try
        ' Children 3 to 5 give the fallback connection and children 0 to 2 the primary. Both allow
        ' 60 seconds to connect.
        sconexaoevritor1 = "server=" & strhost & ";user id=" & vconta & ";password=CHANGE_ME;database=" & vbanco & ";Connect Timeout=60"
        sconexaoevritor = "server=" & strhostevritor & ";user id=" & vcontaevritor & ";password=CHANGE_ME;database=" & vbancoevritor & ";Connect Timeout=60"
    End Sub
    ''' <summary>
    ''' A thin wrapper: failure shows a message and returns "".
    ''' </summary>
    Public Function criptografar(ByVal vtexto As String) As String
        Dim retorno As String = Crypto.Encrypt(vtexto)
        criptografar = retorno

    End Function
    Public Function descriptografar(ByVal vtexto As String) As String
        Dim retorno As String = Crypto.Decrypt(vtexto)
        descriptografar = retorno

    End Function

    ''' <summary>
    ''' Opens an OleDb reader on vconexao, or on sconexao when none is given. A failed open is
    ''' retried once with a 90-second timeout, and a second failure propagates. CloseConnection
    ''' means closing the reader also closes the connection, so the caller must close it.
    ''' </summary>
    Public Function leitora(ByVal instrucao As String, Optional ByVal vconexao As String = "") As System.Data.OleDb.OleDbDataReader
        If Len(vconexao) = 0 Then
            vconexao = sconexao
        End If
        Dim myConnection As New System.Data.OleDb.OleDbConnection(vconexao)
        Try
            myConnection.Open()
        Catch ex As Exception
            vconexao = vconexao & ";Connect Timeout=90"
            myConnection.ConnectionString = vconexao
            myConnection.Open()

        End Try

        Dim myCommand As New System.Data.OleDb.OleDbCommand(instrucao, myConnection)
        leitora = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function
    ''' <summary>
    ''' Works like leitora for MySQL, but a failed retry does not throw. It clears gconectado and
    ''' returns Nothing. Errors from the query itself still propagate.
    ''' </summary>
    Public Function leitor(ByVal instrucao As String, Optional ByVal vconexao As String = "") As MySql.Data.MySqlClient.MySqlDataReader
        If Len(vconexao) = 0 Then
            vconexao = sconexao
        End If
        ' Reset on every call so the flag describes this call only.
        gconectado = True
        Dim myConnection As New MySql.Data.MySqlClient.MySqlConnection(vconexao)
        Try
            myConnection.Open()
        Catch ex As Exception
            vconexao = vconexao & ";Connect Timeout=90"
            myConnection.ConnectionString = vconexao
            Try
                myConnection.Open()
            Catch ex2 As Exception
                gconectado = False


            End Try
        End Try
        If gconectado = True Then
            Dim myCommand As New MySqlCommand(instrucao, myConnection)
            leitor = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If
    End Function
    ''' <summary>
    ''' Runs a non-query over OleDb, by default on sconexaolocal. It returns False on any failure
    ''' without a message and disposes the connection on both paths.
    ''' </summary>
    Public Function rodacomandoa(ByVal instrucao As String, Optional ByVal vconexao As String = "") As Boolean
        If Len(vconexao) = 0 Then
            vconexao = sconexaolocal
        End If
        Dim myConnection As System.Data.OleDb.OleDbConnection = Nothing
        Try
            myConnection = New System.Data.OleDb.OleDbConnection(vconexao)
            myConnection.Open()
            Dim myCommand As New System.Data.OleDb.OleDbCommand(instrucao, myConnection)
            myCommand.ExecuteNonQuery()
            myConnection.Close()
            myConnection.Dispose()
            rodacomandoa = True
        Catch ex As Exception
            rodacomandoa = False
            If myConnection IsNot Nothing Then myConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Runs a non-query over MySQL on sconexao by default. A failure shows the exception message
    ''' and returns False.
    ''' </summary>
    Public Function rodacomando(ByVal instrucao As String, Optional ByVal vconexao As String = "") As Boolean
        If Len(vconexao) = 0 Then
            vconexao = sconexao
        End If
        Dim myConnection As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            myConnection = New MySql.Data.MySqlClient.MySqlConnection(vconexao)
            myConnection.Open()
            Dim myCommand As New MySqlCommand(instrucao, myConnection)
            myCommand.ExecuteNonQuery()
            myConnection.Close()
            myConnection.Dispose()
            rodacomando = True
        Catch ex As Exception
            rodacomando = False
            If myConnection IsNot Nothing Then myConnection.Dispose()
            MsgBox(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Startup sequence. Disabling the timer makes it run once. After a successful licence check,
    ''' an up-to-date executable is launched and the process ends, while an outdated one is
    ''' downloaded first. When validation returns False, the form simply stays open.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        If validacliente() = True Then
            If verificaversao() = True Then
                Shell(System.Windows.Forms.Application.StartupPath & "\light2012.exe", AppWinStyle.NormalFocus, False)
                End
            Else
                baixaversao()
            End If
        End If
    End Sub

End Class
