' Tests of the jobs: Form1 is created as the program creates it, its buttons are pressed and its
' dialogs answered as a user would, then what the user sees and what the database holds is checked.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection

Module Testes

    Dim Passaram, Falharam As Integer

    Sub Verificar(descricao As String, ok As Boolean)
        If ok Then
            Passaram += 1
        Else
            Falharam += 1
            Console.WriteLine("FAILED: " & descricao)
        End If
    End Sub

    Function Main() As Integer
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ImagemBD.Tests", Guid.NewGuid().ToString())).FullName)
        Iniciar()
        Dim f As Form1 = EscolherImagem()
        SalvarImagem(f)
        RecuperarImagem(f)
        Console.WriteLine(Passaram & " passed, " & Falharam & " failed")
        Return If(Falharam = 0, 0, 1)
    End Function

    Sub Iniciar()
        Dim programa As Process = Executar("mono", """" & GetType(Form1).Assembly.Location & """")
        Threading.Thread.Sleep(5000)
        Dim janela As Process = Executar("xdotool", "search --name ^Imagens$")
        janela.WaitForExit()
        Verificar("start: the program keeps running with its window", Not programa.HasExited AndAlso janela.ExitCode = 0)
        If Not programa.HasExited Then programa.Kill()
    End Sub

    Function EscolherImagem() As Form1
        Dim f As New Form1
        f.Show()
        Dim jpeg As String = CriarJpeg(400, 300)
        Pressionar(f, "btnObterImagem", jpeg)
        Verificar("Escolher Imagem shows the chosen picture", ImagemDe(f) IsNot Nothing AndAlso ImagemDe(f).Size = New Size(400, 300))
        Dim escolhida As Image = ImagemDe(f)
        Pressionar(f, "btnObterImagem", Nothing)
        Verificar("Escolher Imagem, Cancel leaves the picture", ImagemDe(f) Is escolhida)
        Pressionar(f, "btnObterImagem", jpeg)
        Verificar("Escolher Imagem again disposes the picture it replaces", Disposta(escolhida))
        Return f
    End Function

    Sub SalvarImagem(f As Form1)
        Dim antes As Integer = LerImpressoes().Count
        Verificar("Salvar Imagem says it saved", Pressionar(f, "btnSalvarImagem", Nothing).SequenceEqual({": Imagem Salva com sucesso."}))
        Dim linhas As List(Of Byte()) = LerImpressoes()
        Verificar("Salvar Imagem stores one row", linhas.Count = antes + 1)
        Using salva As Image = Image.FromStream(New MemoryStream(linhas.Last()))
            Verificar("Salvar Imagem stores a JPEG of the picture", salva.RawFormat.Equals(ImageFormat.Jpeg) AndAlso salva.Size = New Size(400, 300))
        End Using

        Dim vazio As New Form1
        vazio.Show()
        Dim mensagens As List(Of String) = Pressionar(vazio, "btnSalvarImagem", Nothing)
        Verificar("Salvar Imagem with no picture shows an error", mensagens.Count = 1 AndAlso mensagens(0).StartsWith(":  Erro "))
        Verificar("Salvar Imagem with no picture stores nothing", LerImpressoes().Count = antes + 1)
    End Sub

    Sub RecuperarImagem(f As Form1)
        Dim linhas As List(Of Byte()) = LerImpressoes()
        Dim arquivos As String() = Directory.GetFiles(".")
        Dim escolhida As Image = ImagemDe(f)
        Verificar("Recuperar Imagem shows no message", Pressionar(f, "btnRecuperarImagem", CStr(linhas.Count)).Count = 0)
        Verificar("Recuperar Imagem shows the picture", ImagemDe(f) IsNot Nothing AndAlso ImagemDe(f).Size = New Size(400, 300))
        Dim novos As String() = Directory.GetFiles(".").Except(arquivos).ToArray()
        Verificar("Recuperar Imagem writes the stored bytes to a file", novos.Length = 1 AndAlso File.ReadAllBytes(novos(0)).SequenceEqual(linhas.Last()))

        Dim mostrada As Image = ImagemDe(f)
        Verificar("Recuperar Imagem, unknown code", Pressionar(f, "btnRecuperarImagem", CStr(linhas.Count + 1)).SequenceEqual({"Erro: Imagem não localizada"}) AndAlso ImagemDe(f) Is mostrada)
        Verificar("Recuperar Imagem, not a number shows an error", Pressionar(f, "btnRecuperarImagem", "abc").Count = 1)
        Verificar("Recuperar Imagem, Cancel does nothing", Pressionar(f, "btnRecuperarImagem", Nothing).Count = 0 AndAlso Directory.GetFiles(".").Length = arquivos.Length + 1)
        Pressionar(f, "btnRecuperarImagem", "1")
        Verificar("Recuperar Imagem again disposes only the picture it showed", Disposta(mostrada) AndAlso Not Disposta(escolhida))
    End Sub

    ' Presses a button of the form. Each dialog it opens is answered: the answer is typed into its
    ' text field and OK or Open pressed, or Cancel when there is no answer; a message box is read
    ' ("caption: text") and closed. Returns the messages shown.
    Function Pressionar(f As Form, botao As String, resposta As String) As List(Of String)
        Dim mensagens As New List(Of String), vistos As New List(Of Form)
        Dim relogio As New Timer With {.Interval = 200}
        AddHandler relogio.Tick,
            Sub()
                Dim d As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(a) a.Modal AndAlso Not vistos.Contains(a))
                If d Is Nothing Then Return
                vistos.Add(d)
                Dim texto As FieldInfo = d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If texto IsNot Nothing Then
                    mensagens.Add(d.Text & ": " & texto.GetValue(d))
                    d.Close()
                    Return
                End If
                d.Controls.Cast(Of Control)().First(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = resposta
                d.Controls.OfType(Of Button)().First(Function(b) If(resposta Is Nothing, b.Text = "Cancel", b.Text = "OK" OrElse b.Text = "Open")).PerformClick()
            End Sub
        relogio.Start()
        CType(f.Controls(botao), Button).PerformClick()
        relogio.Dispose()
        Return mensagens
    End Function

    Function Disposta(imagem As Image) As Boolean
        Try
            Return imagem.Width = 0
        Catch ex As ArgumentException
            Return True
        End Try
    End Function

    Function ImagemDe(f As Form) As Image
        Return CType(f.Controls("picImagem"), PictureBox).Image
    End Function

    ' A JPEG of random pixels, so that it is larger than one TDS packet. It is written outside the
    ' folder that the file dialog opens, where Mono's thumbnail thread would deadlock the dialog.
    Function CriarJpeg(largura As Integer, altura As Integer) As String
        Dim sorteio As New Random(1)
        Dim arquivo As String = Path.Combine(Directory.CreateDirectory("escolhas").FullName, "escolhida.jpg")
        Using imagem As New Bitmap(largura, altura)
            For x As Integer = 0 To largura - 1
                For y As Integer = 0 To altura - 1
                    imagem.SetPixel(x, y, Color.FromArgb(255, Color.FromArgb(sorteio.Next())))
                Next
            Next
            imagem.Save(arquivo, ImageFormat.Jpeg)
        End Using
        Return arquivo
    End Function

    ' The Imagem column of every row of Impressoes, by ID, read with the program's own setting
    ' (with a parameter, as the program's commands, so that SqlClient sends it as sp_executesql).
    Function LerImpressoes() As List(Of Byte())
        Dim secao As ClientSettingsSection = ConfigurationManager.GetSection("applicationSettings/ImagemBD.My.MySettings")
        Dim linhas As New List(Of Byte())
        Using con As New SqlConnection(secao.Settings.Get("CadastroConnectionString").Value.ValueXml.InnerText)
            Using com As New SqlCommand("Select Imagem from Impressoes where ID > @ID order by ID", con)
                com.Parameters.AddWithValue("@ID", 0)
                con.Open()
                Using leitor As SqlDataReader = com.ExecuteReader()
                    Do While leitor.Read()
                        linhas.Add(leitor(0))
                    Loop
                End Using
            End Using
        End Using
        Return linhas
    End Function

    Function Executar(programa As String, argumentos As String) As Process
        Return Process.Start(New ProcessStartInfo(programa, argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function
End Module
