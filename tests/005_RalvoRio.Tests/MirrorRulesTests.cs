using System.IO;
using System.Linq;
using System.Text;
using Obsaza.Utility;
using Xunit;

// The rules the mirror files (the engine's record of what is in the cloud) rest on.
public class MirrorRulesTests
{
    [Fact]
    public void NamesTravelAsBase64OfUtf8AndWhatIsNotBase64DecodesEmpty()
    {
        Assert.Equal("UmVwb3J0IMOpdMOpLmRvYw==", SimpleBase64.Encode("Report été.doc"));
        Assert.Equal("Report été.doc", SimpleBase64.Decode("UmVwb3J0IMOpdMOpLmRvYw=="));
        Assert.Equal("", SimpleBase64.Decode("not base64!"));
    }

    [Fact]
    public void LongFolderPathsShortenByTheStandardCrc32()
    {
        Assert.Equal(0xCBF43926u, CRC32.CalcCRC32Byte(Encoding.ASCII.GetBytes("123456789")));
        Assert.Equal(0u, CRC32.CalcCRC32Byte(new byte[0]));
    }

    [Fact]
    public void MirrorFileKeepsItsUtf16AndFindsSectionsAndKeysWhateverTheirCase()
    {
        string path = Path.GetTempFileName();
        File.WriteAllBytes(path, new byte[] { 0xFF, 0xFE });
        var ini = new IniFile(path);

        Assert.Equal("", ini.IniReadValue("FILE_ID", "a.txt"));
        ini.IniWriteValue("PATHKEY", "PATHKEY", @"C:\Docs\");
        ini.IniWriteValue("FILE_ID", "a.txt", "11");
        ini.IniWriteValue("FILE_ID", "b*?c.txt", "12");
        ini.IniWriteValue("file_id", "A.TXT", "13");
        ini.IniWriteValue("FOLDER_ID", "Sub", "20");

        Assert.Equal("13", ini.IniReadValue("FILE_ID", "a.txt"));
        Assert.Equal(@"C:\Docs\", new IniFile(path).IniReadValue("PathKey", "pathkey"));
        Assert.Equal(new[] { "a.txt", "b*?c.txt" }, ini.IniGetKeys("FILE_ID"));
        Assert.Empty(ini.IniGetKeys("FILE_STAT"));
        Assert.Equal(new byte[] { 0xFF, 0xFE }, File.ReadAllBytes(path).Take(2));
        Assert.Contains("[FOLDER_ID]", File.ReadAllText(path, Encoding.Unicode));
        File.Delete(path);
    }
}
