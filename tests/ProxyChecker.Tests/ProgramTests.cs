using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using WebStandIn;
using Xunit;

namespace ProxyChecker.Tests
{
    // Runs Proxy_Checker.exe in a temp working folder, its answers piped to stdin, against the
    // proxies and pages of an in-process WebStandIn serving that folder.
    public sealed class ProgramTests : IDisposable
    {
        const string Full = "\"ScrapeUrl\": \"WEB/scraped.txt\",\n\"CheckUrl\": \"WEB/checked.txt\",\n\"JudgeUrl\": \"WEB/judge/\"";
        readonly string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        readonly StandIn standIn;
        readonly int web;

        public ProgramTests()
        {
            Directory.CreateDirectory(dir);
            standIn = new StandIn(dir);
            web = standIn.Web(0);
        }

        public void Dispose()
        {
            standIn.Dispose();
            Directory.Delete(dir, true);
        }

        string Run(string config, string input)
        {
            File.WriteAllText(Path.Combine(dir, "Config.json"), "{\n" + config.Replace("WEB", "http://127.0.0.1:" + web) + "\n}");
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Proxy_Checker.exe") + "\"")
            { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
            using (Process process = Process.Start(info))
            {
                process.StandardInput.Write(input);
                process.StandardInput.Close();
                var error = process.StandardError.ReadToEndAsync();
                string output = process.StandardOutput.ReadToEnd();
                Assert.True(process.WaitForExit(120000));
                return output + error.Result;
            }
        }

        string Dead()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            string proxy = "127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return proxy;
        }

        string[] Working()
        {
            string path = Path.Combine(dir, "Working.txt");
            return File.Exists(path) ? File.ReadAllLines(path, Encoding.Unicode) : new string[0];
        }

        [Theory]
        [InlineData("1")]
        [InlineData("2")]
        [InlineData("3")]
        public void OwnFileKeepsOnlyTheWorkingProxies(string type)
        {
            string good = "127.0.0.1:" + (type == "1" ? standIn.HttpProxy(0, "elite") : type == "2" ? standIn.Socks4(0) : standIn.Socks5(0));
            // A line that does not parse is counted dead, and the check goes on to the next lines.
            File.WriteAllText(Path.Combine(dir, "mine.txt"), "not a proxy\n" + good + "\n" + Dead());
            string output = Run(Full, "1\n10\n3\n" + type + "\nmine.txt\n");
            Assert.Equal(new[] { good }, Working());
            Assert.Contains("dead - 127.0.0.1:", output);
            Assert.Contains("dead - not a proxy", output);
        }

        [Theory]
        [InlineData("1", "checked.txt", "HTTP_Working_Proxies.txt")]
        [InlineData("2", "scraped.txt", "HTTPProxies.txt")]
        public void DownloadedListIsChecked(string source, string page, string download)
        {
            string good = "127.0.0.1:" + standIn.HttpProxy(0, "transparent");
            File.WriteAllText(Path.Combine(dir, page), good + "\n" + Dead() + "\n");
            Run(Full, "4\n10\n" + source + "\n1\n");
            Assert.True(File.Exists(Path.Combine(dir, download)));
            Assert.Equal(new[] { good }, Working());
        }

        [Theory]
        [InlineData("1", "\"ScrapeUrl\": \"WEB/scraped.txt\",", "HTTP_Working_Proxies.txt")]
        [InlineData("2", "\"CheckUrl\": \"WEB/checked.txt\",", "HTTPProxies.txt")]
        public void ConfigWithoutTheEntryEnds(string source, string config, string download)
        {
            File.WriteAllText(Path.Combine(dir, "checked.txt"), Dead());
            File.WriteAllText(Path.Combine(dir, "scraped.txt"), Dead());
            Assert.Contains("Could not load config.json!", Run(config + "\n\"JudgeUrl\": \"WEB/judge/\"", "4\n10\n" + source + "\n1\n"));
            Assert.False(File.Exists(Path.Combine(dir, download)));
        }

        [Fact]
        public void NonNumberThreadsEndsBeforeAnyDownload()
        {
            File.WriteAllText(Path.Combine(dir, "checked.txt"), Dead());
            Assert.Contains("FormatException", Run(Full, "many\n10\n1\n1\n"));
            Assert.False(File.Exists(Path.Combine(dir, "HTTP_Working_Proxies.txt")));
        }
    }
}
