' Tests of the 21 CFR protection level: a reading asked for on home is taken once stable and saved, and a
' saved result is signed, through the program's own screens against DeviceSim.
Imports System.Reflection

Public Class CfrTests
    Implements IDisposable

    Private ReadOnly sim As DeviceSim
    Private ReadOnly operatorindex As Integer

    ' Protection level CFR, the operator is the logged-in user (Traceability), readings saved as taken.
    Public Sub New()
        sim = CalibrationTests.PowerUp()
        users.protectionlevel = classusers.protectionlevels.cfr
        config.glp.loguser = 3
        config.record.mode = enumrecordmode.auto
        config.read.response = 0
        operatorindex = users.findname("operator")
        users.loginuser(operatorindex)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CalibrationTests.PowerDown(sim)
        users.logoutuser()
        users.loadfromdatabase()
        config.loadfromdatabase()
    End Sub

    ' Read (A) on home: "Preparing data..." until the buffer is stable (or the method's stability delay has
    ' passed), then the reading is taken and saved.
    <Theory>
    <InlineData(classmethods.classmethod.classstability.STABNONE)>
    <InlineData(classmethods.classmethod.classstability.STABDELAY)>
    Public Sub ReadingIsTakenWhenStableAndSaved(ByVal stability As Byte)
        Dim saved As Long
        methods.selectedmethod.stability.mode = stability
        methods.selectedmethod.stability.noof = 2
        LoginTests.OnHome(Sub(home)
                              Assert.True(LoginTests.WaitFor(Function() autozero = AUTOZERODONE And optics.result.saved <> optics.enumsaved.stabilising, 10))
                              sim.Send("rotation 20")
                              Assert.True(LoginTests.WaitFor(Function() optics.result.saved <> optics.enumsaved.stabilising And HomeTests.Key(home, 0) = lang.keyrefs(4), 10))   ' a tick shows Read on A
                              saved = optics.result.noofsavedresults()
                              home.pressed_read()
                              Assert.True(LoginTests.WaitFor(Function() optics.result.saved = optics.enumsaved.readingsaved, 10))
                          End Sub)
        Assert.Equal(saved + 1, optics.result.noofsavedresults())
        Dim reading As New optics.classresult
        Assert.True(reading.loadfromdatabase(saved, True))
        Assert.Equal("20.00", reading.reading.ToString("0.00"))
        Assert.Equal(users.member(operatorindex).actualname, reading.user)
    End Sub

    ' A user accepted on the CFR review has no PIN yet; adding it still hands its name to the network login.
    <Fact>
    Public Sub UserAcceptedOnTheReviewIsAdded()
        Dim member As New classusers.classmember With {.name = "reviewed", .actualname = "Reviewed User", .usertype = users.member(users.findname("calibrator", True)).usertype}
        Assert.True(users.add(member))
        users.loadfromdatabase()
        Assert.True(users.findname("reviewed") > 0)
    End Sub

    ' Sign (C) on a saved result's signatures: the user confirms with the PIN, passes it and comments; the
    ' operator's approval level signs as submitter.
    <Fact>
    Public Sub SavedResultIsSignedByTheLoggedInUser()
        optics.result.datenum = Now
        optics.result.savetodatabase()
        Assert.True(MenuDataSaved.loadeditem.loadfromdatabase(0, True))
        Dim messages As New List(Of String)
        Dim driver As Timer = CalibrationTests.Drive(messages, "PasswordEntry:123D", "Msgpopup:C", "AlphaEntry:D")
        Dim screen As New MenuDataSavedResultSignatures
        AddHandler screen.Shown, Sub()
                                     screen.GetType.GetMethod("picboxSoftC_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(screen, {Nothing, Nothing})
                                     screen.Close()
                                 End Sub
        screen.ShowDialog()
        driver.Stop()
        Assert.Single(messages)
        Dim signed As New optics.classresult
        Assert.True(signed.loadfromdatabase(0, True))
        Assert.Equal(optics.classresult.classsignature.signresult.pass, signed.signaturesubmitter.result)
        Assert.Equal(users.member(operatorindex).actualname, signed.signaturesubmitter.name)
        Assert.Equal(optics.classresult.classsignature.signresult.notsigned, signed.signaturereviewer.result)
    End Sub

End Class
