/*
 * Tests ConfigFileBase through TestSettings, which has one Sealed string entry and one boolean
 * entry and saves itself as XML. SaveSample writes a sample file into a fresh temporary directory
 * for each test. The tests cover loading, refusal of a sealed value edited outside the program,
 * the ".previous" copy kept on a second save, and reading a double under another culture.
 */
using System;
using System.Globalization;
using System.IO;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    public class TestSettings : ConfigFileBase
    {
        public TestSettings() : base("") { }
        public TestSettings(string fullPath) : base(fullPath) { }

        /// <summary>
        /// Marking the entry Sealed is what makes LoadFile reject an outside edit of it.
        /// </summary>
        public ConfigEntryString UserEmail { get; set; } = new ConfigEntryString { Type = ConfigEntryBase.ConfigEntryTypes.Sealed };
        public ConfigEntryBoolean RememberMe { get; set; } = new ConfigEntryBoolean();

        /// <summary>
        /// Save ends up here, writing the whole object as XML to FullPath.
        /// </summary>
        public override void _Save() => XMLHelper.SaveAsXMLFile(this, FullPath);
    }

    public class SealedSettingsTests : IDisposable
    {
        private readonly string _Dir = Path.Combine(Path.GetTempPath(), "u016-" + Guid.NewGuid().ToString("N"));

        public SealedSettingsTests() => Directory.CreateDirectory(_Dir);
        public void Dispose() => Directory.Delete(_Dir, true);

        private string SaveSample()
        {
            var file = Path.Combine(_Dir, "client.xml");
            var settings = new TestSettings(file);
            settings.UserEmail.Value = "anna@example.org";
            settings.RememberMe.Value = true;
            settings.Save();
            return file;
        }

        [Fact]
        public void SavedFileLoadsWithItsValues()
        {
            var file = SaveSample();

            var loaded = ConfigFileBase.LoadFile<TestSettings>(file);

            Assert.Equal("anna@example.org", loaded.UserEmail.Value);
            Assert.True(loaded.RememberMe.Value);
            // The saved file holds at least one XML comment next to the values.
            Assert.Contains("<!--", File.ReadAllText(file));
        }

        [Fact]
        public void TamperedSealedEntryIsRefused()
        {
            var file = SaveSample();
            // Only the sealed value is changed in the text, so the load must fail and must not
            // return the edited value.
            File.WriteAllText(file, File.ReadAllText(file).Replace("anna@example.org", "mallory@example.org"));

            Assert.Throws<Sealable.HashException>(() => ConfigFileBase.LoadFile<TestSettings>(file));
        }

        [Fact]
        public void SavingAgainKeepsThePreviousFileBeside()
        {
            var file = SaveSample();
            var settings = ConfigFileBase.LoadFile<TestSettings>(file);
            settings.UserEmail.Value = "bert@example.org";
            settings.Save();

            Assert.Equal("bert@example.org", ConfigFileBase.LoadFile<TestSettings>(file).UserEmail.Value);
            // The second Save leaves the first file's content in a copy named with ".previous"
            // added.
            Assert.Contains("anna@example.org", File.ReadAllText(file + ".previous"));
        }

        [Fact]
        public void NumberSavedUnderOneCultureLoadsUnderAnother()
        {
            var culture = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentCulture = new CultureInfo("de-DE");
                // de-DE uses a comma as its decimal separator, so this text would fail to parse
                // under en-US if TextValue followed the current culture.
                var text = new ConfigFileBase.ConfigEntryDouble { Value = 1.25 }.TextValue;
                CultureInfo.CurrentCulture = new CultureInfo("en-US");

                Assert.Equal(1.25, new ConfigFileBase.ConfigEntryDouble { TextValue = text }.Value);
            }
            finally
            {
                // The culture is restored so that other tests running on this thread are not
                // affected.
                CultureInfo.CurrentCulture = culture;
            }
        }
    }
}
