''' <summary>The main window opens and restores the saved settings.</summary>
Public Class StartTests

    <Fact>
    Public Sub OpensWithTheSavedServerUrl()
        ' Values seeded in the registry before the form opens must show up in its controls once it
        ' is visible.
        Using t As New TestForm(New Dictionary(Of String, String) From {{"ServerURL", "http://127.0.0.1:5999"}, {"Timeout", "45"}})
            Assert.Equal("http://127.0.0.1:5999", t.Form.txtServerURL.Text)
            Assert.Equal("45", t.Form.txtTimeout.Text)
            Assert.True(t.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrBadSettingFallsBackToTheDefault()
        ' A Nothing value deletes the entry, so Timeout is missing and NonDocItemLimit is
        ' non-numeric. Both must fall back to their defaults of 100 and 500.
        Using t As New TestForm(New Dictionary(Of String, String) From {{"Timeout", Nothing}, {"NonDocItemLimit", "many"}})
            Assert.Equal("100", t.Form.txtTimeout.Text)
            Assert.Equal("500", t.Form.txtNonDocItemLimit.Text)
        End Using
    End Sub

End Class
