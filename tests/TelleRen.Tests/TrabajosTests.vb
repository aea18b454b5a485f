''' <summary>
''' One test for each job of shared/JOBS.md, through Form1 as the program makes it.
''' </summary>
Public Class TrabajosTests

    <Fact>
    Public Sub Inicio_AbreConTituloValoresPerfilesYTareas()
        Probar(Sub(f)
                   Assert.NotEqual("Form1", f.Text)
                   Assert.StartsWith(f.Text.TrimEnd(" "c, ":"c), Campo(Of Label)(f, "lblTitulo").Text)
                   Assert.Equal("C:\Origen", Campo(Of TextBox)(f, "txtOrigen").Text)
                   Assert.Equal("D:\Destino", Campo(Of TextBox)(f, "txtDestino").Text)
                   Assert.Equal("*.*", Campo(Of TextBox)(f, "txtFiltro").Text)
                   Assert.Equal(Junto("robocopy.log"), Campo(Of TextBox)(f, "txtRutaLog").Text)
                   Assert.Equal(16D, Campo(Of NumericUpDown)(f, "nudHilos").Value)
                   Assert.True(Campo(Of CheckBox)(f, "chkIncluyeVacios").Checked)
                   Assert.Equal("Ready", Campo(Of Label)(f, "lblEstado").Text)
                   Assert.True(Directory.Exists(Junto("PerfilesRobocopy")))
                   Assert.Equal({"nightly"}, Campo(Of ComboBox)(f, "cmbPerfiles").Items.Cast(Of String)())
                   Assert.Equal({"nightly"}, Campo(Of ComboBox)(f, "cmbPerfilProgramacion").Items.Cast(Of String)())
                   Dim tareas As DataGridView = Campo(Of DataGridView)(f, "dgvProgramador")
                   Assert.Equal(1, tareas.Rows.Count)
                   Assert.Equal("Backup", tareas.Rows(0).Cells("Nombre").Value)
                   Assert.Equal("-", tareas.Rows(0).Cells("ProximaEjecucion").Value)
               End Sub,
               Sub()
                   Directory.CreateDirectory(Junto("PerfilesRobocopy"))
                   File.WriteAllText(Junto("PerfilesRobocopy/nightly.json"), "{}")
                   File.WriteAllText(Junto("programador.json"), "[{""Nombre"":""Backup"",""Perfil"":""nightly"",""Tipo"":""Never"",""Activa"":true}]")
               End Sub)
    End Sub

End Class
