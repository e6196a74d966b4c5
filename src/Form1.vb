' Loads a JPEG from disk into a picture box, stores it as bytes in the Impressoes table, and reads
' a stored row back by ID to display it. The image chosen in the load handler is kept in a field
' that the save handler encodes, so a picture must be loaded before saving. Retrieval writes the
' fetched bytes to a new file in the working directory and loads the display from that file.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Data.SqlClient


Public Class Form1

    ''' <summary>
    ''' Holds the image picked by the user. It is Nothing until the first load, so saving before
    ''' then throws inside Save and the catch shows the error.
    ''' </summary>
    Dim ImageAUsar As Image

    Private Sub btnObterImagem_Click(sender As Object, e As EventArgs) Handles btnObterImagem.Click
        Using Arquivo As New OpenFileDialog With {
                .Filter = "Jpg (*.jpg)|*.jpg"
                }
            If Arquivo.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Keeps the previously shown and chosen images so they are disposed only after the
                ' picture box points at the new one.
                Dim Mostrada As Image = picImagem.Image, Escolhida As Image = ImageAUsar
                ImageAUsar = Image.FromFile(Arquivo.FileName)
                picImagem.Image = ImageAUsar
                Mostrada?.Dispose()
                Escolhida?.Dispose()
            End If

        End Using
    End Sub
    Private Sub btnSalvarImagem_Click(sender As Object, e As EventArgs) Handles btnSalvarImagem.Click
        Try
            Using con As New SqlConnection(My.Settings.CadastroConnectionString)
                Using com As New SqlCommand("Insert into Impressoes(Imagem) values (@Imagem)", con)
                    Using imagemStream As New MemoryStream
                        ' Re-encodes the image as JPEG in memory, and ToArray supplies the bytes
                        ' bound to @Imagem.
                        ImageAUsar.Save(imagemStream, ImageFormat.Jpeg)
                        com.Parameters.AddWithValue("@Imagem", imagemStream.ToArray)
                        con.Open()
                        com.ExecuteNonQuery()
                        MessageBox.Show("Imagem Salva com sucesso.")
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(" Erro " & ex.Message)
        End Try

    End Sub

    Private Sub btnRecuperarImagem_Click(sender As Object, e As EventArgs) Handles btnRecuperarImagem.Click
        Try
            Dim ImagemID As String = InputBox("Informe o código da Imagem", "Recupera Imagens", "1", 400, 400)
            If (String.IsNullOrWhiteSpace(ImagemID)) Then
                Exit Sub
            End If
            Using conn As New SqlConnection(My.Settings.CadastroConnectionString)
                Using comm As New SqlCommand("Select Imagem from Impressoes where ID=@ID", conn)
                    ' Non-numeric input makes Convert.ToInt32 throw a FormatException, which is
                    ' reported by the catch below.
                    comm.Parameters.AddWithValue("@ID", Convert.ToInt32(ImagemID))
                    conn.Open()
                    ' ExecuteScalar yields the first column of the first row, or Nothing when no
                    ' row has this ID.
                    Dim imagemArray As Byte() = comm.ExecuteScalar()
                    If imagemArray Is Nothing Then
                        MessageBox.Show("Imagem não localizada", "Erro")
                        Exit Sub
                    End If

                    ' The file name is the current time as a Windows file time, and CreateNew
                    ' throws if that file already exists.
                    Dim Arquivo As String = Convert.ToString(DateTime.Now.ToFileTime)
                    Dim fileToCreate As FileStream = New FileStream(Arquivo, FileMode.CreateNew, FileAccess.Write)

                    fileToCreate.Write(imagemArray, 0, imagemArray.Length)
                    fileToCreate.Flush()
                    fileToCreate.Close()

                    Dim Mostrada As Image = picImagem.Image
                    ' Image.FromFile keeps the file open for as long as the image is alive.
                    picImagem.Image = Image.FromFile(Arquivo)
                    ' Salvar Imagem still saves the chosen picture.
                    If Mostrada IsNot ImageAUsar Then Mostrada?.Dispose()


                End Using

            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub
End Class
