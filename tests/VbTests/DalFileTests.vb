Imports System.IO
Imports DAL
Imports Xunit

''' <summary>
''' Local folders, blob files kept in the file cache, and the text encryption the settings use.
''' </summary>
Public Class DalFileTests
    ''' <summary>
    ''' A new instance is built per test, so the test database connection is opened before each one.
    ''' </summary>
    Public Sub New()
        TestDb.Connect()
    End Sub

    <Fact>
    Public Sub SpecialDirsLieUnderMachineStorageAndExist()
        ' Each folder asserted here lies under the MachineStorage root. The Logs folder with a
        ' file name gives Logs\today.txt, and the folder holding it is created.
        Dim machine = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.MachineStorage)
        Dim log = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Logs, "today.txt")
        Assert.Equal(Path.Combine(machine, "Logs", "today.txt"), log)
        Assert.True(Directory.Exists(Path.GetDirectoryName(log)))
        Assert.Equal(Path.Combine(machine, "FixedFiles"), FileUtils.GetSpecialDir(FileUtils.SpecialDirs.FixedFiles))
        ' Extra name parts after the special dir are joined in the order given.
        Assert.Equal(Path.Combine(machine, "WordMerge", "MergeImages"), FileUtils.GetSpecialDir(FileUtils.SpecialDirs.WordMerge, "WordMerge", "MergeImages"))
        ' Asking for a subfolder of Temp also creates that subfolder.
        Assert.True(Directory.Exists(FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Temp, "Images")))
    End Sub

    <Fact>
    Public Sub ADocumentPutInTheCacheComesBackAndIsDated()
        Dim doc As New PatientDocument With {.PatientID = Guid.NewGuid, .Name = "letter"}
        doc.SetExtension("x.TXT")
        doc.Save()
        Dim src = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid}.txt")
        File.WriteAllText(src, "Dear patient")
        ' MoveFileIn moves the source into the cache instead of copying it, so the temp file is
        ' gone afterwards.
        doc.MoveFileIn(src)
        Assert.False(File.Exists(src))

        Dim reloaded = PatientDocument.GetOneById(doc.PatientDocumentID)
        ' Moving the file in stamps ModifiedUtc on the saved row, as the reload shows.
        Assert.True(reloaded.ModifiedUtc > Date.UtcNow.AddMinutes(-5))
        ' Both the cached file and the temp copy hold the moved text.
        Assert.Equal("Dear patient", File.ReadAllText(reloaded.GetFileName()))
        Assert.Equal("Dear patient", File.ReadAllText(reloaded.GetTempFilename()))

        ' DeleteDocument removes the file: GetFileName becomes Nothing, and the Documents key root
        ' no longer holds the id's .txt file.
        reloaded.DeleteDocument()
        Assert.Null(reloaded.GetFileName())
        Assert.False(FileUtils.CacheFileExistsAtSource(FileUtils.KeyRoots.Documents, doc.PatientDocumentID, ".txt"))
    End Sub

    <Fact>
    Public Sub EncryptedTextRoundTripsAndTheLicenceIsNotGranted()
        Dim secret = "Unlimited – 2026"
        ' The encoded text differs from the input and decodes back to it, including the non-ASCII
        ' dash.
        Dim enc = Encryption.Encryption.TripleDesEncode(secret)
        Assert.NotEqual(secret, enc)
        Assert.Equal(secret, Encryption.Encryption.TripleDesDecode(enc))
        ' Decoding gives "" both for Nothing and for the Base64 input on the next line, instead of
        ' throwing.
        Assert.Equal("", Encryption.Encryption.TripleDesDecode(Nothing))
        Assert.Equal("", Encryption.Encryption.TripleDesDecode("bm90IGVuY3J5cHRlZA=="))
        ' An edition that is not encrypted is no licensed edition.
        Assert.Equal(CType(0, IxmenexSKU), DAL.Models.SlClient.SkuFromEncrypted("Unlimited"))

        ' Nothing in the practice database holds a licensed edition, so the check gives Express.
        Assert.Equal(IxmenexSKU.Express, Encryption.Security.GetSKU(Properties.SlbeConnectionString))
    End Sub
End Class
