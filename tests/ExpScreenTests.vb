Public Class ExpScreenTests

    ''' <summary>frmExp with its key path open to the test: OnKeyDown raises KeyDown as a press does.</summary>
    Private Class KeyedExp
        Inherits frmExp
        Public Function Press(ByVal ParamArray keyList() As Keys) As Integer
            Dim lCode As Integer = -1
            For Each k As Keys In keyList
                OnKeyDown(New KeyEventArgs(k))
            Next
            GetResponse(lCode)
            Return lCode
        End Function
    End Class

    <Fact>
    Public Sub KeysGiveTheirCodesOnlyWhenAllowed()
        Using f As New KeyedExp
            Assert.Equal("", f.Init(0, 2, 2))
            f.SetResponseKeys(New Integer() {Keys.NumPad4, Keys.NumPad6}, Keys.Add, Keys.Add)
            ' Disabled: answers and the start key are not recorded, Escape is.
            Assert.Equal(-1, f.Press(Keys.NumPad4, Keys.Add))
            Assert.Equal(258, f.Press(Keys.NumPad6, Keys.Escape))
            ' Enabled without answers: only the start key.
            f.EnableResponse(False)
            Assert.Equal(256, f.Press(Keys.NumPad6, Keys.Add))
            Assert.Equal(-1, f.Press())
            ' Enabled with answers: a response key gives its index; presses are read in order.
            f.EnableResponse(True)
            Assert.Equal(1, f.Press(Keys.NumPad6, Keys.Add))
            Assert.Equal(256, f.Press())
            Assert.Equal(0, f.Press(Keys.NumPad4))
            ' DisableResponse drops presses not yet read.
            f.Press(Keys.NumPad4, Keys.NumPad4)
            f.DisableResponse()
            Assert.Equal(-1, f.Press())
            ' A next key that differs from the start key gives 257.
            f.SetResponseKeys(New Integer() {Keys.NumPad4, Keys.NumPad6}, Keys.Add, Keys.Subtract)
            f.EnableResponse(False)
            Assert.Equal(257, f.Press(Keys.Subtract))
        End Using
    End Sub

    <Fact>
    Public Sub InitRefusesCountsItCannotShow()
        Using f As New frmExp
            Assert.Contains("0 response buttons", f.Init(0, 0, 2))
            Assert.Contains("9 intervals", f.Init(0, 2, 9))
            Assert.Equal("", f.Init(0, 8, 1))
        End Using
    End Sub

End Class
