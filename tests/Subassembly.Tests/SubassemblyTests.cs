using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>
/// Each test inserts a subassembly in the host stand-in, run as its own process in a temp copy of
/// its output folder, so that the template is found beside Civil3D.exe.
/// </summary>
public class SubassemblyTests : IDisposable
{
    readonly string host = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

    public SubassemblyTests()
    {
        Directory.CreateDirectory(host);
        foreach (string file in new[] { "Civil3D.exe", "Civil3DApi.dll", "ProxyDllTemplate.tpl", "Subassembly.dll" })
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(host, file));
    }

    public void Dispose()
    {
        Directory.Delete(host, true);
    }

    string Template => Path.Combine(host, "ProxyDllTemplate.tpl");

    string Proxy(string xamlFileName) => Path.Combine(host, xamlFileName + "_Proxy.dll");

    /// <summary>Runs the host stand-in on one class; returns its exit code and all it printed.</summary>
    (int ExitCode, string Output) Insert(string className)
    {
        var start = new ProcessStartInfo("mono", "Civil3D.exe Subassembly.dll Subassembly." + className)
        {
            WorkingDirectory = host,
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            StandardOutputEncoding = Encoding.UTF8,
        };
        start.EnvironmentVariables["LANG"] = "C.UTF-8";
        using (Process process = Process.Start(start))
        {
            string output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
            process.WaitForExit();
            return (process.ExitCode, output);
        }
    }

    [Theory]
    [InlineData("LiniaJednotorowa_Peron_Jednokrawędziowy", "e604924863e6409baf4ac7b86a7682de", "13.3.854.0")]
    [InlineData("SciekTrojkatny50x50x20", "f58f521f6c054a9caaff4daaa3020e4c", "13.0.613.0")]
    [InlineData("barieraSP10h", "67ba72073b824751a5ca5c1d33d61b74", "13.2.707.0")]
    [InlineData("BarieraPrzystankowa", "94741f2ec5034a01ba4a00971e18e058", "13.5.131.0")]
    [InlineData("barieraSP06n", "0d83b92c212543c7a3e3507e91527505", "13.2.707.0")]
    [InlineData("barieraSP10n", "0548983e25bb4f6bba3b72c75d31be58", "13.2.707.0")]
    [InlineData("Kraweznik15x30x100", "9a590ec5b3224f07b88c725b3a20516e", "13.0.613.0")]
    [InlineData("Chodnik", "8d74e38c5962463f8fa2a6b6ab6d328d", "13.2.707.0")]
    [InlineData("Skrajnia_kolejowa", "58f026d452724adf99805d66037708b8", "13.4.1358.0")]
    [InlineData("LiniaJednotorowa", "8b694f15662545a295664793374d8c47", "13.3.854.0")]
    [InlineData("Wykop_Sciany_Oporowe", "b77aa012e9574e9e96e3fcf33bea9fff", "13.4.1385.0")]
    [InlineData("barieraSP05n", "13abe5aad09e4dc39a1bbc63dcce82f1", "13.2.707.0")]
    [InlineData("SkarpaZalezna", "f9ad20bfcd0141ab8e9bb6f77e1cae1d", "13.4.1358.0")]
    [InlineData("Kraweznik15x25x100", "64402dfc09414059858d81e1dcd52a88", "13.0.613.0")]
    [InlineData("Obrzeze8x30x100", "f6cb6bd04ad7448e81d8203971b9aa6e", "13.0.613.0")]
    [InlineData("Obrzeze6x20x100", "dc33fef0320847adaf29d14ee477b067", "13.0.613.0")]
    [InlineData("Kraweznik12x25x100", "cf73f5b161bc4c51803d87fb34d5860e", "13.0.613.0")]
    public void HostInsertsAndDrawsTheSubassemblyThroughItsProxy(string className, string xamlFileName, string version)
    {
        (int exitCode, string output) = Insert(className);

        string names = className + " " + xamlFileName + ".xaml " + version;
        Assert.Equal(new[] { "GetLogicalNames " + names, "GetInputParameters " + names, "GetOutputParameters " + names, "Draw " + names },
            output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
        Assert.Equal(0, exitCode);
        Assert.True(File.Exists(Proxy(xamlFileName)));

        // Without the template, the cached proxy is used as it is.
        File.Delete(Template);
        Assert.Equal((0, output), Insert(className));
    }

    [Fact]
    public void CachedProxyIsReusedUntilTheTemplateIsNewer()
    {
        string proxy = Proxy("8d74e38c5962463f8fa2a6b6ab6d328d");
        Insert("Chodnik");
        DateTime built = File.GetLastWriteTime(proxy);

        Assert.Equal(0, Insert("Chodnik").ExitCode);
        Assert.Equal(built, File.GetLastWriteTime(proxy));

        File.SetLastWriteTime(proxy, built.AddHours(-1));
        File.SetLastWriteTime(Template, built.AddMinutes(-30));
        Assert.Equal(0, Insert("Chodnik").ExitCode);
        Assert.True(File.GetLastWriteTime(proxy) > built.AddMinutes(-30));
    }

    [Fact]
    public void TemplateThatDoesNotCompileEndsTheFirstCall()
    {
        File.WriteAllText(Template, "this is not C#");

        (int exitCode, string output) = Insert("Chodnik");

        Assert.NotEqual(0, exitCode);
        Assert.Contains("Failed to compile assembly from source!", output);
        Assert.DoesNotContain("GetLogicalNames", output);
    }
}
