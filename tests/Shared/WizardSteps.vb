Imports System.Drawing
Imports System.Windows.Forms

''' <summary>What a user does on the wizards' sign-in page and with their window, for WindowDriver steps.</summary>
Public Module WizardSteps
    Public Sub SignIn(ByVal f As Form, ByVal id As String, ByVal pwd As String)
        WindowDriver.Find(f, "TextBox_Username").Text = id
        WindowDriver.Find(f, "TextBox_Password").Text = pwd
        WindowDriver.Click(f, "PictureBox_Next")
    End Sub

    Public Sub Register(ByVal f As Form, ByVal id As String, ByVal pwd As String, ByVal confirm As String)
        CType(WindowDriver.Find(f, "RadioButton_GetNewAccount"), RadioButton).Checked = True
        WindowDriver.Find(f, "TextBox_Username").Text = id
        WindowDriver.Find(f, "TextBox_Password").Text = pwd
        WindowDriver.Find(f, "TextBox_EmailConfirm").Text = confirm
        CType(WindowDriver.Find(f, "CheckBox_TermsOfUse"), CheckBox).Checked = True
        WindowDriver.Click(f, "PictureBox_Next")
    End Sub

    ''' <summary>Picks path in the form's folder dialog, opened by the named button; the dialog is then the top window.</summary>
    Public Sub Browse(ByVal f As Form, ByVal button As String, ByVal path As String)
        CType(WindowDriver.Hidden(f, "FolderBrowserDialog1"), FolderBrowserDialog).SelectedPath = path
        WindowDriver.Click(f, button)
    End Sub

    ''' <summary>
    ''' Drags the wizard at (100, 100) by its background, then by its title, 100 to the right and 60
    ''' down, closes it and returns where each drag left it. The background goes first, so no
    ''' offset that a press on the title recorded can serve it.
    ''' </summary>
    Public Function DragByTitleAndBackground(ByVal f As Form) As List(Of Point)
        DragByTitleAndBackground = New List(Of Point)
        For Each grip As Control In {f, WindowDriver.Find(f, "PictureBox_Title")}
            f.Location = New Point(100, 100)
            Cursor.Position = New Point(150, 110)
            WindowDriver.Raise(grip, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, 10, 0))
            Cursor.Position = New Point(250, 170)
            WindowDriver.Raise(grip, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 150, 70, 0))
            DragByTitleAndBackground.Add(f.Location)
        Next
        f.Close()
    End Function

    ''' <summary>
    ''' Answers the resend-mail dialog as a user does: reads the mail for a while first, so the
    ''' wizard's login timer sees the new account's stored credentials and closes the wizard under
    ''' the dialog, then opens the verification link and confirms.
    ''' </summary>
    Public Sub VerifyAfterAWhile(ByVal dialog As Form, ByVal service As StorageServiceFixture, ByVal id As String)
        Dim readUntil As Date = Now.AddSeconds(1.5)
        Do While Now < readUntil
            Application.DoEvents()
        Loop
        service.OpenVerificationMail(id)
        dialog.AcceptButton.PerformClick()
    End Sub

    ''' <summary>
    ''' Signs in to the seeded account while the service cannot be reached, then with a one-time code
    ''' on the account: a wrong code, then the right one. The messages shown go to seen and whether
    ''' the code box showed to codeAsked; the caller clears the code with service.SetCode("").
    ''' </summary>
    Public Function NoServiceThenCodeSteps(ByVal service As StorageServiceFixture, ByVal seen As List(Of String), ByVal codeAsked As List(Of Boolean)) As Action(Of Form)()
        Return {
            Sub(f)
                StorageServiceFixture.SetPortal("http://127.0.0.1:1")
                SignIn(f, StorageServiceFixture.Seeded, "password1")
            End Sub,
            Sub(box)
                seen.Add(WindowDriver.Answer(box))
                StorageServiceFixture.SetPortal(service.URL)
                service.SetCode("123456")
            End Sub,
            Sub(f) SignIn(f, StorageServiceFixture.Seeded, "password1"),
            Sub(f)
                codeAsked.Add(WindowDriver.Find(f, "TextBox_OTP").Visible)
                WindowDriver.Find(f, "TextBox_OTP").Text = "000000"
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub,
            Sub(box) seen.Add(WindowDriver.Answer(box)),
            Sub(f)
                WindowDriver.Find(f, "TextBox_OTP").Text = "123456"
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub}
    End Function
End Module
