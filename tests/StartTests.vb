' Windows Forms under Mono is safest with one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Theory>
    <InlineData(True, DialogResult.OK)>
    <InlineData(False, DialogResult.Cancel)>
    Public Sub StartDialogAnswersItsButtons(pressOK As Boolean, result As DialogResult)
        Using d As New Dialog1
            ' Shown fires once the modal loop is running, so the click ends ShowDialog with that
            ' button's result.
            AddHandler d.Shown, Sub() Call If(pressOK, d.OK_Button, d.Cancel_Button).PerformClick()
            Assert.Equal(result, d.ShowDialog())
        End Using
    End Sub

    <Fact>
    Public Sub ProgramHoldsTheResourcesForm1Reads()
        ' Resources are looked up by the root namespace plus the file name; a missing one comes
        ' back as Nothing.
        For Each name In {"Documento.rtf", "firmware.bin", "spiffs.bin"}
            Assert.NotNull(GetType(Form1).Assembly.GetManifestResourceStream("SMSB121TH_Update." & name))
        Next
    End Sub

    <Fact>
    Public Sub HelpButtonShowsTheAboutBox()
        Dim product As String = Nothing
        ' The help handler blocks while the about box is open, so this timer, ticking every 100 ms
        ' inside its message loop, reads the product label and clicks OK to end it.
        Using form As New Form1, closer As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.OfType(Of AboutBox1)().ToList()
                                            product = box.LabelProductName.Text
                                            box.OKButton.PerformClick()
                                        Next
                                    End Sub
            GetType(Form1).GetMethod("Form1_HelpButtonClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, New ComponentModel.CancelEventArgs})
        End Using
        ' The product name comes from the assembly attributes that AboutBox1 shows.
        Assert.Equal("SMSB121TH Updater", product)
    End Sub

End Class
