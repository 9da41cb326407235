' Each test starts the real Form1 and plays the dashboard page's part by calling its public methods.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Form1 keeps its store in this file beside the executable, and the tests read it directly to
    ''' check what Form1 wrote.
    ''' </summary>
    Private ReadOnly db As String = IO.Path.Combine(Application.StartupPath, "pt.db3")
    Private ReadOnly forms As New List(Of Form1)

    Public Sub New()
        ' Deleting the file first makes each test a first start with no store.
        IO.File.Delete(db)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forms are disposed before the file is deleted, so the next test begins without a store.
        forms.ForEach(Sub(f) f.Dispose())
        IO.File.Delete(db)
    End Sub

    Private Function Started() As Form1
        Dim form As New Form1()
        forms.Add(form)
        ' Once the form is shown, the Users table exists, as the first test shows by reading it at
        ' once.
        form.Show()
        Return form
    End Function

    Private Function Query(ByVal sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New SQLiteConnection("Data Source=" & db)
            connection.Open()
            Using reader = New SQLiteCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    ' Each row is flattened to "a|b|c" from its first three columns, so the SQL
                    ' must select at least three. A statement that returns no rows yields an empty
                    ' list.
                    rows.Add(reader(0) & "|" & reader(1) & "|" & reader(2))
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Function Rows() As List(Of String)
        Return Query("SELECT User_Id, User_Name, Data FROM Users")
    End Function

    <Fact>
    Public Sub FirstStartMakesTheStoreAndASecondStartKeepsItsRowsAndDeviceCode()
        Dim first = Started()
        Assert.Empty(Rows())
        first.User_Data("7", "Ann")
        Dim second = Started()
        ' The device code must stay the same across starts on one machine.
        Assert.Equal(first.Get_Data(), second.Get_Data())
        Assert.Equal({"7|Ann|" & first.Get_Data()}, Rows())
    End Sub

    <Fact>
    Public Sub UserDataBindsTheUserToThisMachinesDeviceCode()
        Dim form = Started()
        form.User_Data("7", "Ann")
        ' The decrypted code must be eight uppercase hex digits, a dash, and then a fixed suffix.
        Assert.Matches("^[0-9A-F]{8}-ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789$", Form1.Decryptvb(form.Get_Data(), "CHANGEME"))
        Assert.Equal({"7|Ann|" & form.Get_Data()}, Rows())
    End Sub

    <Fact>
    Public Sub CheckLoginWithNoUserReturns3AndMakesAMissingTableAgain()
        Dim form = Started()
        Assert.Equal(3, form.Check_Login())
        Query("DROP TABLE Users")
        ' Reading Rows afterwards without an error shows that Check_Login made the table again.
        Assert.Equal(3, form.Check_Login())
        Assert.Empty(Rows())
    End Sub

    <Fact>
    Public Sub UpdateNameRenamesTheStoredUser()
        Dim form = Started()
        form.User_Data("7", "Ann")
        form.Update_Name("Bo")
        Assert.Equal({"7|Bo|" & form.Get_Data()}, Rows())
    End Sub

    <Fact>
    Public Sub SortFieldStartsAtLiveSdAndTakesWhatThePageSets()
        Dim form = Started()
        Assert.Equal("-ABS_Live_SD", form.Get_Sort_Field())
        form.Set_Sort_Field("Name")
        Assert.Equal("Name", form.Get_Sort_Field())
    End Sub

    <Fact>
    Public Sub DecryptvbUndoesEncryptvbAndReturnsNothingForABadText()
        Dim text = "Zoë ~#+= Ærø"
        ' Non-ASCII letters and symbols must survive the round trip.
        Assert.Equal(text, Form1.Decryptvb(Form1.Encryptvb(text, "CHANGEME"), "CHANGEME"))
        ' Text that is not Base64 gives Nothing instead of an exception.
        Assert.Null(Form1.Decryptvb("not base 64!", "CHANGEME"))
    End Sub

    <Fact>
    Public Sub ResizeBelowTheMinimumSnapsBack()
        Dim form = Started()
        ' Sizes below the minimum snap back to 1024 by 768.
        form.Width = 500
        form.Height = 300
        Assert.Equal(1024, form.Width)
        Assert.Equal(768, form.Height)
    End Sub
End Class
