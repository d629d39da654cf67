' Tests of the software update from a USB stick (Maintenance -> Software update): the package check the
' menu makes (usbdisk.updateavailable) and the copy into User\Update that updatesoftware makes before
' it starts the update tool.

Public Class SoftwareUpdateTests

    Private Const Stick As String = "/USBDisk1"

    ' A stick with an update package; _compatibility.dat names the software it fits.
    Private Shared Sub MakePackage(ByVal compatibility As String)
        IO.Directory.CreateDirectory(Stick & "/Update/Software")
        IO.File.WriteAllText(Stick & "/Update/_compatibility.dat", compatibility)
        IO.File.WriteAllText(Stick & "/Update/_description.dat", "Version 1.0.1" & vbCr)
        IO.File.WriteAllText(Stick & "/Update/Software/ADP400.exe", "new program")
    End Sub

    <Fact>
    Public Sub UpdatePackageIsCopiedToUserUpdate()
        Dim copied As String = AppFolder & "/User/Update"
        MakePackage("ADP400-01A")
        Try
            Assert.True(colourandconnect.usbdisk.updateavailable())
            colourandconnect.usbdisk.updatesoftwarecopyfolder(New IO.DirectoryInfo(Stick & "\Update"))
            Assert.Equal("new program", IO.File.ReadAllText(copied & "/Software/ADP400.exe"))
            Assert.Equal("ADP400-01A", IO.File.ReadAllText(copied & "/_compatibility.dat"))
            Assert.Equal("new program", IO.File.ReadAllText(Stick & "/Update/Software/ADP400.exe"))
        Finally
            IO.Directory.Delete(Stick, True)
            If IO.Directory.Exists(copied) Then IO.Directory.Delete(copied, True)
        End Try
    End Sub

    <Fact>
    Public Sub PackageForOtherSoftwareIsNotOffered()
        MakePackage("ADP400-02A")
        Try
            Assert.False(colourandconnect.usbdisk.updateavailable())
        Finally
            IO.Directory.Delete(Stick, True)
        End Try
    End Sub

End Class
