Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Tests of atualizador.Form1. Each test drives the form through NaTela, which closes the form's
''' modal dialogs and returns their text, so a test can check what the user would have been told.
''' </summary>
Public Class Form1Tests
    ''' <summary>
    ''' The tests create and delete chave.ini and light2012.exe in this folder, where the form under
    ''' test is expected to look for them.
    ''' </summary>
    Private Shared ReadOnly pasta As String = Application.StartupPath
    ''' <summary>
    ''' The version the tests expect the site to report; it is checked against versaosite and
    ''' against the window title during a download.
    ''' </summary>
    Private Const versaodosite As String = "2.0.0.0"

    ' Runs acao on a form thread of its own, as the program's; closes each dialog that it opens and returns their messages.
    Private Shared Function NaTela(acao As Action) As String
        ' This is written only on the form thread and read only after Join, which waits for that
        ' thread to finish.
        Dim mensagens As String = ""
        ' An exception from acao is kept here and rethrown on the calling thread, so a failed
        ' assertion inside acao fails the test.
        Dim falha As Exception = Nothing
        Dim tela As New Thread(Sub()
                                   ' A Forms timer ticks only while its thread pumps messages,
                                   ' which a modal dialog's own loop does. Each tick, every 200
                                   ' ms, therefore closes at most one open dialog.
                                   Dim fecha As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
                                   AddHandler fecha.Tick, Sub()
                                                              For Each f As Form In Application.OpenForms
                                                                  If f.Modal Then
                                                                      ' Each modal form is expected to carry a non-public
                                                                      ' instance field msgbox_text. Its value plus a line
                                                                      ' feed is appended, so two dialogs give two lines.
                                                                      mensagens &= f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f) & vbLf
                                                                      f.Close()
                                                                      ' Closing a form changes Application.OpenForms, so
                                                                      ' enumeration stops here. A second dialog waits for
                                                                      ' the next tick.
                                                                      Exit For
                                                                  End If
                                                              Next
                                                          End Sub
                                   Try
                                       acao()
                                   Catch ex As Exception
                                       falha = ex
                                   End Try
                                   ' Disposing stops the timer before the thread ends.
                                   fecha.Dispose()
                               End Sub)
        ' Forms and common dialogs need a single-threaded apartment.
        tela.SetApartmentState(ApartmentState.STA)
        tela.Start()
        tela.Join()
        ' ExceptionDispatchInfo keeps the original stack trace when rethrowing.
        If falha IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(falha).Throw()
        Return mensagens
    End Function

    ' A Form1 whose start timer is stopped, so that only the job under test runs.
    Private Shared Function Parado() As atualizador.Form1
        Dim frm As New atualizador.Form1
        ' A new Form1 has Timer1 enabled, as the first test asserts. Disabling it keeps its Tick
        ' from firing while the method under test runs.
        frm.Timer1.Enabled = False
        Return frm
    End Function

    ' The form thread's messages during a download: runs what the download posts to it, but in place of the end of a
    ' download that succeeded, which launches the program and ends the process, notes that the download ended.
    Private Class SemFim
        Inherits SynchronizationContext
        ''' <summary>
        ''' Posted callbacks queue here and run, in post order, only on the thread that calls
        ''' Esperar.
        ''' </summary>
        Private ReadOnly fila As New Concurrent.BlockingCollection(Of Action)
        ''' <summary>
        ''' This is set by the queued step for a completion callback and read by Esperar on the same
        ''' thread.
        ''' </summary>
        Private terminou As Boolean

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' Only a completion callback carries AsyncCompletedEventArgs. For any other state fim
            ' is Nothing and the callback runs unchanged.
            Dim fim As ComponentModel.AsyncCompletedEventArgs = TryCast(state, ComponentModel.AsyncCompletedEventArgs)
            fila.Add(Sub()
                         ' A completion without an Error is swallowed. One with an Error runs, so
                         ' the failure path is exercised.
                         If fim Is Nothing OrElse fim.Error IsNot Nothing Then d(state)
                         ' For example, the posts progress, progress, completion leave terminou
                         ' False, False, True, so Esperar stops after the third.
                         terminou = fim IsNot Nothing
                     End Sub)
        End Sub

        ''' <summary>
        ''' This must be called on the thread that installed this context, before that thread
        ''' returns.
        ''' </summary>
        Public Sub Esperar()
            Dim passo As Action = Nothing
            Do Until terminou
                ' The test fails if nothing is posted within 30 s, instead of hanging.
                Assert.True(fila.TryTake(passo, 30000))
                passo()
            Loop
        End Sub
    End Class

    ' Runs acao with the vendor's web site out of reach.
    Private Shared Sub SemSite(acao As Action)
        ' The proxy is saved and restored in Finally, so later tests reach the network again.
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        ' Port 1 on loopback normally refuses connections, so requests that go through the default
        ' proxy fail quickly.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Try
            acao()
        Finally
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Sub Inicio_abre_a_janela_com_a_barra_escondida_e_o_timer_ligado()
        NaTela(Sub()
                   Dim frm As New atualizador.Form1
                   frm.Show()
                   Assert.Equal("Atualizador", frm.Text)
                   Assert.NotNull(frm.Icon)
                   Assert.False(frm.prog1.Visible)
                   Assert.True(frm.Timer1.Enabled)
                   ' The timer is stopped before Close so its Tick does not run during teardown.
                   frm.Timer1.Enabled = False
                   frm.Close()
               End Sub)
    End Sub

    <Fact>
    Sub Validacliente_recusa_sem_chave_e_empresa_desconhecida()
        Dim chave As String = Path.Combine(pasta, "chave.ini")
        ' With no key file, validacliente is expected to show one administrator message and return
        ' False.
        File.Delete(chave)
        Dim resultado As Boolean = True
        ' resultado starts True, so the assertion after this line shows that validacliente set it.
        Assert.Equal("Contate o Administrador do Sistema" & vbLf, NaTela(Sub() resultado = Parado().validacliente()))
        Assert.False(resultado)
        Try
            Assert.Equal("", NaTela(Sub()
                                        Dim frm As atualizador.Form1 = Parado()
                                        ' The key holds an encrypted unknown company name. The
                                        ' test expects no dialog and a connection made
                                        ' (gconectado), yet the client is still refused.
                                        File.WriteAllText(chave, frm.criptografar("Empresa Desconhecida") & vbCrLf)
                                        resultado = frm.validacliente()
                                        Assert.True(frm.gconectado)
                                    End Sub))
            Assert.False(resultado)
        Finally
            ' The key file is removed even if an assertion fails, so other tests start without
            ' one.
            File.Delete(chave)
        End Try
    End Sub

    <Fact>
    Sub Pegandobanco_le_os_servidores_do_site_ou_usa_os_seus()
        NaTela(Sub()
                   Dim frm As atualizador.Form1 = Parado()
                   ' With the site reachable, both strings point at the local host. With it cut
                   ' off, they fall back to the built-in host. Only the prefixes are checked, so
                   ' further options may follow.
                   frm.pegandobanco()
                   Assert.StartsWith("server=127.0.0.1;user id=evritor11;password=CHANGE_ME;database=evritor11;", frm.sconexaoevritor)
                   Assert.StartsWith("server=127.0.0.1;user id=evritor12;password=CHANGE_ME;database=evritor12;", frm.sconexaoevritor1)
                   SemSite(AddressOf frm.pegandobanco)
                   Assert.StartsWith("server=mysql.evritor.com.br;user id=evritor11;password=CHANGE_ME;database=evritor11;", frm.sconexaoevritor)
                   Assert.StartsWith("server=mysql.evritor.com.br;user id=evritor12;password=CHANGE_ME;database=evritor12;", frm.sconexaoevritor1)
               End Sub)
    End Sub

    <Fact>
    Sub Criptografia_vai_e_volta_e_recusa_o_que_nao_e_cifra()
        Dim resultado As String = Nothing
        ' Decrypting text that is not a cipher is expected to show a dialog and leave "".
        Assert.NotEqual("", NaTela(Sub()
                                       Dim frm As atualizador.Form1 = Parado()
                                       Dim cifra As String = frm.criptografar("Empresa Inativa")
                                       Assert.NotEqual("Empresa Inativa", cifra)
                                       Assert.Equal("Empresa Inativa", frm.descriptografar(cifra))
                                       resultado = frm.descriptografar("isto nao e cifra")
                                   End Sub))
        Assert.Equal("", resultado)
    End Sub

    <Fact>
    Sub Verificaversao_compara_com_a_versao_do_site()
        ' With the program absent, the local version cannot match the site's. verificaversao then
        ' returns False, stores the site version and retitles the window.
        File.Delete(Path.Combine(pasta, "light2012.exe"))
        NaTela(Sub()
                   Dim frm As atualizador.Form1 = Parado()
                   Assert.False(frm.verificaversao())
                   Assert.Equal(versaodosite, frm.versaosite)
                   Assert.Equal("Aguarde, Atualizando a Versão do Sistema", frm.Text)
                   frm = Parado()
                   ' With the site unreachable, verificaversao returns True and leaves the default
                   ' title.
                   SemSite(Sub() Assert.True(frm.verificaversao()))
                   Assert.Equal("Atualizador", frm.Text)
               End Sub)
    End Sub

    <Fact>
    Sub Baixaversao_traz_o_programa_do_site_com_a_barra_de_progresso()
        Dim programa As String = Path.Combine(pasta, "light2012.exe")
        File.Delete(programa)
        Try
            NaTela(Sub()
                       Dim frm As atualizador.Form1 = Parado()
                       ' This call is made first so that versaosite is filled in for the title
                       ' check below.
                       frm.verificaversao()
                       Dim download As New SemFim
                       ' The context is installed on this thread before baixaversao, so the
                       ' download's callbacks are posted to SemFim.
                       SynchronizationContext.SetSynchronizationContext(download)
                       frm.baixaversao()
                       Assert.True(frm.prog1.Visible)
                       Assert.Equal("Atualizando Sistema - Versão : " & versaodosite, frm.Text)
                       download.Esperar()
                       ' After the download, a fresh form finds that the program's version matches
                       ' the site's.
                       Assert.True(Parado().verificaversao())
                   End Sub)
            Dim frmfalha As atualizador.Form1 = Nothing
            Assert.NotEqual("", NaTela(Sub()
                                           frmfalha = Parado()
                                           Dim falha As New SemFim
                                           SynchronizationContext.SetSynchronizationContext(falha)
                                           ' With the site cut off, the completion carries an
                                           ' Error. SemFim runs it, a dialog appears and the form
                                           ' gets disposed.
                                           SemSite(Sub()
                                                       frmfalha.baixaversao()
                                                       falha.Esperar()
                                                   End Sub)
                                       End Sub))
            ' This is checked after the form thread has ended.
            Assert.True(frmfalha.IsDisposed)
        Finally
            File.Delete(programa)
        End Try
    End Sub

    <Fact>
    Sub Rodacomando_grava_e_leitor_le_no_banco()
        NaTela(Sub()
                   Dim frm As atualizador.Form1 = Parado()
                   frm.pegandobanco()
                   ' The table is dropped first, so a repeated run starts from an empty table.
                   Assert.True(frm.rodacomando("drop table if exists rascunho", frm.sconexaoevritor))
                   Assert.True(frm.rodacomando("create table rascunho (nome varchar(20))", frm.sconexaoevritor))
                   Assert.True(frm.rodacomando("insert into rascunho values ('gravado')", frm.sconexaoevritor))
                   ' The returned reader stays open with its connection and is closed after the
                   ' checks.
                   Dim reader = frm.leitor("select nome from rascunho", frm.sconexaoevritor)
                   Assert.True(frm.gconectado)
                   Assert.True(reader.Read)
                   Assert.Equal("gravado", reader.Item("nome"))
                   reader.Close()
               End Sub)
    End Sub

    <Fact>
    Sub Leitor_e_rodacomando_acusam_servidor_fora_e_sql_errado()
        Dim mensagens As String = NaTela(Sub()
                                             Dim frm As atualizador.Form1 = Parado()
                                             ' A refused connection makes leitor return Nothing
                                             ' and leave gconectado False.
                                             Assert.Null(frm.leitor("select 1", "server=127.0.0.1;port=1;user id=ninguem"))
                                             Assert.False(frm.gconectado)
                                             frm.pegandobanco()
                                             ' The server rejects the text, and its error message,
                                             ' shown in a dialog, is matched after NaTela returns.
                                             Assert.False(frm.rodacomando("isto nao e sql", frm.sconexaoevritor))
                                         End Sub)
        Assert.Contains("SQL syntax", mensagens)
    End Sub
End Class
