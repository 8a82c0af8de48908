/*
 * Tests CATRConfig against a throwaway copy of a stub simulator tree. The constructor copies the
 * tree into a random temporary root and points XDG_CONFIG_HOME into that root, and Dispose deletes
 * it. Assertions either compare values read back by a second instance or read the rewritten
 * Aircraft.cfg and panel.cfg lines directly. One test reads the stub through IniFile.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace ATRConfig.Tests
{
    /// <summary>
    /// Each test works on its own copy of stubs/fs and its own settings folder, and, as
    /// MainWindow does, loads before it changes and saves; a fresh CATRConfig loads the result.
    /// </summary>
    public class CATRConfigTests : IDisposable
    {
        /// <summary>
        /// A random name per instance; xUnit builds a new instance for every test, so tests never
        /// share files.
        /// </summary>
        readonly string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        readonly string fsPath, aircraft, settings;

        public CATRConfigTests()
        {
            // The stub tree is expected beside the test assembly, in a folder named fs.
            string source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fs");
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
            {
                // Substring keeps the path below the source folder, starting with its separator,
                // so e.g. source/SimObjects/a.cfg becomes root/fs/SimObjects/a.cfg.
                string target = root + "/fs" + file.Substring(source.Length);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target);
            }
            fsPath = root + "/fs/";
            aircraft = fsPath + "SimObjects/Airplanes/BraveRo ATR 72-500/";
            // Where ATR.cfg is expected under the configured root; only tests that write there
            // create this folder.
            settings = root + "/config/Tellania/BraveRo ATR 72-500/";
            Directory.CreateDirectory(root + "/config");
            // The variable is process-wide, so each test instance points it at its own root before
            // any Load.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", root + "/config");
        }

        public void Dispose()
        {
            // The recursive delete removes the copied tree and any settings written during the
            // test.
            Directory.Delete(root, true);
        }

        CATRConfig Loaded()
        {
            var config = new CATRConfig();
            // Load is asserted to succeed, so a broken stub fails here rather than at a later
            // value check.
            Assert.True(config.Load(fsPath));
            return config;
        }

        CATRConfig SavedAndLoaded(Action<CATRConfig> change)
        {
            // Fields the change does not touch keep the values Load read, so Save rewrites them
            // unchanged.
            CATRConfig config = Loaded();
            change(config);
            Assert.True(config.Save(fsPath));
            // A new instance, so the asserts see only what Save wrote.
            return Loaded();
        }

        [Fact]
        public void SettingsKeptInAtrCfgComeBackAsSaved()
        {
            CATRConfig loaded = SavedAndLoaded(c =>
            {
                c.Startup = StartupType.Boarding;
                c.Reflections = false;
                c.CabinType = CabinType.EleganceRed;
                c.Units = 1;
                c.YDAutoOff = false;
                c.APAutoOff = false;
                c.ADCForGPS = true;
                c.Hotkey = (int)Keys.F7;
                c.Shift = false;
                c.Ctrl = false;
                c.RudderLimit = 4096;
                c.AileronLimit = 8192;
                c.ElevatorLimit = 15360;
                // Refresh and Volume are replaced as whole arrays with a distinct value at each
                // index, so a shifted or swapped element would fail.
                c.Refresh = new[] { RefreshRate.Slowest, RefreshRate.Slower, RefreshRate.Medium, RefreshRate.Fast, RefreshRate.Faster };
                c.LockAspectRatio = false;
                c.Sound = new[] { false, true, false, true, false };
                c.Volume = new[] { 0, 5, 10, 15, 20 };
                c.VCTextures = VCTexture.Standard;
                c.VCGauges = VCGauge.Standard;
            });

            Assert.Equal(StartupType.Boarding, loaded.Startup);
            Assert.False(loaded.Reflections);
            Assert.Equal(CabinType.EleganceRed, loaded.CabinType);
            Assert.Equal(1, loaded.Units);
            Assert.False(loaded.YDAutoOff);
            Assert.False(loaded.APAutoOff);
            Assert.True(loaded.ADCForGPS);
            Assert.Equal((int)Keys.F7, loaded.Hotkey);
            Assert.False(loaded.Shift);
            Assert.False(loaded.Ctrl);
            Assert.Equal(new[] { 4096, 8192, 15360 }, new[] { loaded.RudderLimit, loaded.AileronLimit, loaded.ElevatorLimit });
            Assert.Equal(new[] { RefreshRate.Slowest, RefreshRate.Slower, RefreshRate.Medium, RefreshRate.Fast, RefreshRate.Faster }, loaded.Refresh);
            Assert.False(loaded.LockAspectRatio);
            Assert.Equal(new[] { false, true, false, true, false }, loaded.Sound);
            Assert.Equal(new[] { 0, 5, 10, 15, 20 }, loaded.Volume);
            Assert.Equal(VCTexture.Standard, loaded.VCTextures);
            Assert.Equal(VCGauge.Standard, loaded.VCGauges);
        }

        [Fact]
        public void SeatsComeBackAndFillThePaxStationsWithTheirWeights()
        {
            // Seats 0 to 19 start as Male, 20 to 47 as Female and 48 to 67 as Child, then four
            // overrides put an empty seat and other types inside those blocks.
            var seats = new SeatType[68];
            for (int i = 0; i < 68; ++i)
                seats[i] = i < 20 ? SeatType.Male : i < 48 ? SeatType.Female : SeatType.Child;
            seats[5] = SeatType.Empty;
            seats[6] = SeatType.Child;
            seats[30] = SeatType.Male;
            seats[66] = SeatType.Female;

            // CopyTo fills the config's own Seat array in place rather than replacing it.
            CATRConfig loaded = SavedAndLoaded(c => seats.CopyTo(c.Seat, 0));

            Assert.Equal(seats, loaded.Seat);
            string[] lines = File.ReadAllLines(aircraft + "Aircraft.cfg");
            // Stations 5 to 7 must hold the summed seat weights of the three passenger sections
            // while keeping each line's other fields.
            Assert.Contains("station_load.5=3420,13,0,0,PAX Section A", lines);
            Assert.Contains("station_load.6=4370,-2.2,0,0,PAX Section B", lines);
            Assert.Contains("station_load.7=1865,-18.2,0,0,PAX Section C", lines);
        }

        [Fact]
        public void CargoReplacesTheStationWeightsAndLoadsBack()
        {
            CATRConfig loaded = SavedAndLoaded(c =>
            {
                c.FwdCargo = 1000;
                c.AftCargo = 450;
            });

            Assert.Equal(1000, loaded.FwdCargo);
            Assert.Equal(450, loaded.AftCargo);
            string[] lines = File.ReadAllLines(aircraft + "Aircraft.cfg");
            // The cargo values replace only the weight field of stations 3 and 4; their arms and
            // names stay as they were.
            Assert.Contains("station_load.3=1000,23.2,0,0,Front Baggage", lines);
            Assert.Contains("station_load.4=450,-32.9,0,0,Rear Baggage", lines);
        }

        [Fact]
        public void WideViewIsWrittenIntoEachTitledFltsimUpToTheFirstGap()
        {
            // Adds a livery in a new [fltsim.3] section that the save is expected to leave without
            // a panel line.
            File.AppendAllText(aircraft + "Aircraft.cfg", "\r\n[fltsim.3]\r\ntitle=Livery D\r\n");

            CATRConfig loaded = SavedAndLoaded(c => c.PanelView = PanelView.WideView);

            Assert.Equal(PanelView.WideView, loaded.PanelView);
            string[] lines = File.ReadAllLines(aircraft + "Aircraft.cfg");
            // Each panel=W line must come directly after its livery's title line.
            Assert.Equal(new[] { "title=Livery A", "panel=W" }, lines.Skip(1).Take(2));
            Assert.Equal(new[] { "title=Livery B", "panel=W" }, lines.Skip(5).Take(2));
            // Livery D must still be the last line, so nothing was added after it.
            Assert.Equal("title=Livery D", lines.Last());
        }

        [Fact]
        public void PanelColorRewritesTheGaugesOfBothPanelsAndLoadsBack()
        {
            CATRConfig loaded = SavedAndLoaded(c =>
            {
                c.PanelView = PanelView.WideView;
                c.PanelColor = PanelColor.Blue;
            });

            Assert.Equal(PanelColor.Blue, loaded.PanelColor);
            foreach (string panel in new[] { "Panel.W", "Panel" })
            {
                string[] lines = File.ReadAllLines(aircraft + panel + "/panel.cfg");
                // Blue is expected as the F1ATRB! prefix on the gauge entries in both panel files;
                // switching back to Brown must remove every such prefix.
                Assert.Contains("gauge00=F1ATRB!PFD, 0,0,300,300", lines);
                Assert.Contains("gauge00=F1ATRB!ND, 0,0,256,256", lines);
            }

            loaded = SavedAndLoaded(c => c.PanelColor = PanelColor.Brown);

            Assert.Equal(PanelColor.Brown, loaded.PanelColor);
            foreach (string panel in new[] { "Panel.W", "Panel" })
                Assert.DoesNotContain("F1ATRB!", File.ReadAllText(aircraft + panel + "/panel.cfg"));
        }

        [Fact]
        public void LoadRoundsTheControlLimitsDownToMultiplesOf1024()
        {
            Directory.CreateDirectory(settings);
            // Written directly so Load sees limits that are not multiples of 1024.
            File.WriteAllText(settings + "ATR.cfg", "[Configuration]\r\nRudderLimit=10500\r\nAileronLimit=1000\r\nElevatorLimit=2048\r\n");

            CATRConfig loaded = Loaded();

            // Each value is rounded down: 10500 is 10240 plus 260, so it becomes 10240; 1000 is
            // below 1024, so 0; 2048 stays.
            Assert.Equal(new[] { 10240, 0, 2048 }, new[] { loaded.RudderLimit, loaded.AileronLimit, loaded.ElevatorLimit });
        }

        [Fact]
        public void WithNoAtrCfgLoadGivesItsOwnDefaultsAndTheAircraftValues()
        {
            CATRConfig loaded = Loaded();

            // Load alone must not create ATR.cfg.
            Assert.False(File.Exists(settings + "ATR.cfg"));
            Assert.Equal(StartupType.Taxi, loaded.Startup);
            Assert.Equal((int)Keys.K, loaded.Hotkey);
            Assert.True(loaded.Shift);
            Assert.False(loaded.Ctrl);
            Assert.True(loaded.LockAspectRatio);
            Assert.Equal(new[] { RefreshRate.Fastest, RefreshRate.Fastest, RefreshRate.Fastest, RefreshRate.Slower, RefreshRate.Slower }, loaded.Refresh);
            Assert.All(loaded.Volume, volume => Assert.Equal(19, volume));
            Assert.All(loaded.Seat, seat => Assert.Equal(SeatType.Empty, seat));
            // MTOW 49604 matches max_gross_weight in the stub's weight_and_balance section, which
            // the last test reads.
            Assert.Equal(new[] { 28660, 49604, 882, 882 }, new[] { loaded.DOW, loaded.MTOW, loaded.FwdCargo, loaded.AftCargo });
            Assert.Equal(PanelView.Standard, loaded.PanelView);
            Assert.Equal(PanelColor.Brown, loaded.PanelColor);
        }

        [Fact]
        public void GetSectionGivesTheKeyAndValueLinesOfTheSection()
        {
            var ini = new IniFiles.IniFile(aircraft + "Aircraft.cfg");

            // The profile API matches section names regardless of case, and GetSection trims the
            // trailing terminators, so the split yields only real lines.
            Assert.Equal(new[] { "title=Livery B" }, ini.GetSection("FLTSIM.1").Split('\0'));
            Assert.Equal("max_gross_weight=49604", ini.GetSection("weight_and_balance").Split('\0')[0]);
        }
    }
}
