/*
 * Holds the settings of the configuration tool and moves them between this object's public fields
 * and three INI-style files. The constructor runs Default() to give most fields built-in values.
 * Load(FSPath) then overwrites them from a per-user ATR.cfg under the application-data folder,
 * from the aircraft's Aircraft.cfg and from the panel.cfg of the detected view. Save(FSPath)
 * writes the user settings back to ATR.cfg and patches the simulator files: the panel choice per
 * fltsim section, the cargo and passenger station loads, and the gauge prefixes for the chosen
 * color. Save reuses the cargo remainder strings that Load captured, so Load is expected to run
 * first.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using IniFiles;

namespace ATRConfig
{
    public class CATRConfig
    {
        //
         // public members
         //
        public StartupType Startup;
        public bool Reflections;
        public CabinType CabinType;
        /// <summary>
        /// Units is stored and saved as a plain integer, 0 by default, and this class attaches no
        /// meaning to its values.
        /// </summary>
        public int Units;
        public bool YDAutoOff;
        public bool APAutoOff;
        /// <summary>
        /// Load keeps RudderLimit, AileronLimit and ElevatorLimit as whole multiples of 1024 by
        /// rounding the stored value down; the default 10240 is ten such steps.
        /// </summary>
        public int RudderLimit;
        public int AileronLimit;
        public int ElevatorLimit;
        /// <summary>
        /// Sound and Volume are parallel by index: 0 copilot, 1 TCAS, 2 GPWS, 3 warnings, 4
        /// ambient, matching the keys Load and Save use in the Sounds section.
        /// </summary>
        public bool[] Sound = new bool[5];
        public int[] Volume = new int[5];
        /// <summary>
        /// Refresh holds one rate per display, indexed 0 PFD, 1 ND, 2 VSI, 3 MCDU and 4 ADU, as
        /// mapped in the Displays section.
        /// </summary>
        public RefreshRate[] Refresh = new RefreshRate[5];
        public bool LockAspectRatio;
        /// <summary>
        /// Seat holds 17 rows of 4 seats flattened as row*4+seat, so the key Seat.3.2 maps to index
        /// 14; Save also groups these indices into three passenger sections.
        /// </summary>
        public SeatType[] Seat = new SeatType[68];
        /// <summary>
        /// FwdCargo holds the first comma-separated field of station_load.3, and FwdCargoString
        /// holds the rest of that entry including its leading comma, so Save can rebuild the line
        /// by concatenating the two; the aft pair does the same for station_load.4.
        /// </summary>
        public int FwdCargo;
        public string FwdCargoString;
        public int AftCargo;
        public string AftCargoString;
        /// <summary>
        /// DOW and MTOW are read from Aircraft.cfg by Load, but Save never writes them back.
        /// </summary>
        public int DOW;
        public int MTOW;
        public VCTexture VCTextures;
        public VCGauge VCGauges;
        /// <summary>
        /// PanelView and PanelColor are not kept in ATR.cfg; Load derives them from Aircraft.cfg
        /// and panel.cfg, and Save applies them to those files.
        /// </summary>
        public PanelView PanelView;
        public PanelColor PanelColor;
        public bool ADCForGPS;
        /// <summary>
        /// Hotkey stores a Windows Forms Keys value as an int, and Shift and Ctrl are its modifier
        /// flags.
        /// </summary>
        public int Hotkey;
        public bool Shift;
        public bool Ctrl;
	
        //
        // public methods
        //

        // Constructor
        public CATRConfig()
        {
            // Setting values here means the object is usable even when Load is never called.
            Default();
        }

        // Default method
        public void Default()
        {
            Startup = StartupType.Taxi;
            Reflections = true;
            VCTextures = VCTexture.HighRes;
            VCGauges = VCGauge.HighRes;
            CabinType = CabinType.Standard;
            Units = 0;
            YDAutoOff = true;
            APAutoOff = true;
            RudderLimit = 10240;
            AileronLimit = 10240;
            ElevatorLimit = 10240;
            ADCForGPS = false;
            Hotkey = (int)Keys.K;
            Shift = true;
            Ctrl = false;
            // Each of the five sound channels starts enabled at volume 19.
            for (int i = 0; i < 5; ++i)
            {
                Sound[i] = true;
                Volume[i] = 19;
            }
            Refresh[0] = RefreshRate.Fastest;
            Refresh[1] = RefreshRate.Fastest;
            Refresh[2] = RefreshRate.Fastest;
            Refresh[3] = RefreshRate.Slower;
            Refresh[4] = RefreshRate.Slower;
            
            // Seating chart
            Seat[0] = SeatType.Male; Seat[1] = SeatType.Empty; Seat[2] = SeatType.Empty; Seat[3] = SeatType.Male;
            // The default chart uses only Male and Empty, while Load falls back to Empty for any
            // seat key it cannot find.
            Seat[4] = SeatType.Male; Seat[5] = SeatType.Empty; Seat[6] = SeatType.Male; Seat[7] = SeatType.Empty;
            Seat[8] = SeatType.Male; Seat[9] = SeatType.Empty; Seat[10] = SeatType.Male; Seat[11] = SeatType.Male;
            Seat[12] = SeatType.Male; Seat[13] = SeatType.Empty; Seat[14] = SeatType.Male; Seat[15] = SeatType.Male;
            Seat[16] = SeatType.Male; Seat[17] = SeatType.Male; Seat[18] = SeatType.Empty; Seat[19] = SeatType.Male;
            Seat[20] = SeatType.Male; Seat[21] = SeatType.Empty; Seat[22] = SeatType.Male; Seat[23] = SeatType.Male;
            Seat[24] = SeatType.Male; Seat[25] = SeatType.Male; Seat[26] = SeatType.Male; Seat[27] = SeatType.Male;
            Seat[28] = SeatType.Male; Seat[29] = SeatType.Empty; Seat[30] = SeatType.Male; Seat[31] = SeatType.Male;
            Seat[32] = SeatType.Male; Seat[33] = SeatType.Empty; Seat[34] = SeatType.Empty; Seat[35] = SeatType.Male;
            Seat[36] = SeatType.Male; Seat[37] = SeatType.Empty; Seat[38] = SeatType.Male; Seat[39] = SeatType.Male;
            Seat[40] = SeatType.Male; Seat[41] = SeatType.Male; Seat[42] = SeatType.Empty; Seat[43] = SeatType.Male;
            Seat[44] = SeatType.Male; Seat[45] = SeatType.Male; Seat[46] = SeatType.Male; Seat[47] = SeatType.Male;
            Seat[48] = SeatType.Empty; Seat[49] = SeatType.Empty; Seat[50] = SeatType.Male; Seat[51] = SeatType.Male;
            Seat[52] = SeatType.Male; Seat[53] = SeatType.Male; Seat[54] = SeatType.Empty; Seat[55] = SeatType.Male;
            Seat[56] = SeatType.Male; Seat[57] = SeatType.Male; Seat[58] = SeatType.Male; Seat[59] = SeatType.Male;
            Seat[60] = SeatType.Male; Seat[61] = SeatType.Male; Seat[62] = SeatType.Male; Seat[63] = SeatType.Male;
            Seat[64] = SeatType.Male; Seat[65] = SeatType.Empty; Seat[66] = SeatType.Male; Seat[67] = SeatType.Male;

            PanelColor = PanelColor.Brown;
            PanelView = PanelView.Standard;
        }

        // Load method
        public bool Load(string FSPath)
        {
            // Any exception from folder creation, file access or parsing below lands in the catch,
            // which shows the message and returns false; fields assigned before the failure keep
            // their new values.
            try
            {
                // Check for configuration path
                string Path = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                // The vendor folder and then the aircraft folder are created one level at a time
                // if absent, so ATR.cfg's directory exists before the file is opened.
                Path += "\\Tellania";
                if (!Directory.Exists(Path))
                {
                    Directory.CreateDirectory(Path);
                }
                Path += "\\BraveRo ATR 72-500";
                if (!Directory.Exists(Path))
                {
                    Directory.CreateDirectory(Path);
                }
                Path += "\\ATR.cfg";

                // Load config
                IniFile ini = new IniFile(Path);
                // Each read passes a fallback equal to the value Default() assigns, and enum
                // fields are cast directly from the stored integer.
                Startup = (StartupType)ini.GetIntValue("Configuration", "Startup", (int)StartupType.Taxi);
                Reflections = ini.GetBoolValue("Configuration", "Reflections", true);
                CabinType = (CabinType)ini.GetIntValue("Configuration", "CabinSelection", (int)CabinType.Standard);
                Units = ini.GetIntValue("Configuration", "Units", 0);
                YDAutoOff = ini.GetBoolValue("Configuration", "YDAutoOff", true);
                APAutoOff = ini.GetBoolValue("Configuration", "APAutoOff", true);
                // Integer division drops the remainder before scaling back: a stored 10300 gives
                // 10300/1024 = 10, then 10*1024 = 10240.
                RudderLimit = ini.GetIntValue("Configuration", "RudderLimit", 10240) / 1024 * 1024;
                AileronLimit = ini.GetIntValue("Configuration", "AileronLimit", 10240) / 1024 * 1024;
                ElevatorLimit = ini.GetIntValue("Configuration", "ElevatorLimit", 10240) / 1024 * 1024;
                ADCForGPS = ini.GetBoolValue("Configuration", "UseADCforGPS", false);
                Hotkey = ini.GetIntValue("Configuration", "FMSHotKey", (int)Keys.K);
                Shift = ini.GetBoolValue("Configuration", "FMSShift", true);
                Ctrl = ini.GetBoolValue("Configuration", "FMSCtrl", false);

                // The display keys fill Refresh indices 0 to 4 in the same order in which Save
                // writes them.
                Refresh[0] = (RefreshRate)ini.GetIntValue("Displays", "PFD", (int)RefreshRate.Fastest);
                Refresh[1] = (RefreshRate)ini.GetIntValue("Displays", "ND", (int)RefreshRate.Fastest);
                Refresh[2] = (RefreshRate)ini.GetIntValue("Displays", "VSI", (int)RefreshRate.Fastest);
                Refresh[3] = (RefreshRate)ini.GetIntValue("Displays", "MCDU", (int)RefreshRate.Slower);
                Refresh[4] = (RefreshRate)ini.GetIntValue("Displays", "ADU", (int)RefreshRate.Slower);
                LockAspectRatio = ini.GetBoolValue("Displays", "LockAspectRatio", true);

                Sound[0] = ini.GetBoolValue("Sounds", "Copilot", true);
                Volume[0] = ini.GetIntValue("Sounds", "Copilot Volume", 19);
                Sound[1] = ini.GetBoolValue("Sounds", "TCAS", true);
                Volume[1] = ini.GetIntValue("Sounds", "TCAS Volume", 19);
                Sound[2] = ini.GetBoolValue("Sounds", "GPWS", true);
                Volume[2] = ini.GetIntValue("Sounds", "GPWS Volume", 19);
                Sound[3] = ini.GetBoolValue("Sounds", "Warnings", true);
                Volume[3] = ini.GetIntValue("Sounds", "Warnings Volume", 19);
                Sound[4] = ini.GetBoolValue("Sounds", "Ambient", true);
                Volume[4] = ini.GetIntValue("Sounds", "Ambient Volume", 19);

                VCTextures = (VCTexture)ini.GetIntValue("ConfigSave", "VCTextures", (int)VCTexture.HighRes);
                VCGauges = (VCGauge)ini.GetIntValue("ConfigSave", "VCGauges", (int)VCGauge.HighRes);

                // Seating chart
                for (int iRow = 0; iRow < 17; ++iRow)
                {
                    for (int iSeat = 0; iSeat < 4; ++iSeat)
                    {
                        // Keys take the form Seat.row.seat, with row 0–16 and seat 0–3, so
                        // Seat.2.1 fills index 9; an absent key falls back to Empty.
                        string sKey = "Seat." + iRow.ToString() + "." + iSeat.ToString();
                        Seat[iRow * 4 + iSeat] = (SeatType)ini.GetIntValue("ConfigSave", sKey, (int)SeatType.Empty);
                    }
                }

                // Load aircraft.cfg
                ini = new IniFile(FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Aircraft.cfg");

                // Panel
                string sPanel = ini.GetStringValue("fltsim.0", "Panel", "");
                // Only the exact value W selects the wide view; any other value, including the
                // empty fallback, gives Standard.
                if (sPanel == "W")
                    PanelView = PanelView.WideView;
                else
                    PanelView = PanelView.Standard;

                MTOW = ini.GetIntValue("weight_and_balance", "max_gross_weight", 48502);
                DOW = ini.GetIntValue("weight_and_balance", "empty_weight", 29762);
                FwdCargoString = ini.GetStringValue("weight_and_balance", "station_load.3", "882,23.2,0,0,Front Baggage");
                AftCargoString = ini.GetStringValue("weight_and_balance", "station_load.4", "882,-32.9,0,0,Rear Baggage");
                // Each cargo entry splits at its first comma: the fallback 882,23.2,0,0,Front
                // Baggage gives FwdCargo 882 and FwdCargoString ,23.2,0,0,Front Baggage. If an
                // entry has no comma, IndexOf returns -1, Substring throws and Load fails through
                // the catch.
                int pos = FwdCargoString.IndexOf(',');
                FwdCargo = Convert.ToInt32(FwdCargoString.Substring(0, pos));
                FwdCargoString = FwdCargoString.Remove(0, pos);
                pos = AftCargoString.IndexOf(',');
                AftCargo = Convert.ToInt32(AftCargoString.Substring(0, pos));
                AftCargoString = AftCargoString.Remove(0, pos);

                // Load panel.cfg
                if (PanelView == PanelView.WideView)
                    sPanel = FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Panel.W\\panel.cfg";
                else
                    sPanel = FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Panel\\panel.cfg";
                // The panel.cfg that is read belongs to the view just detected: Panel.W for the
                // wide view, Panel otherwise.
                ini = new IniFile(sPanel);

                // Panel
                sPanel = ini.GetStringValue("window00", "gauge00", "").ToUpper();
                // Only gauge00 of window00 is inspected, and it is upper-cased first, so a match
                // there in any letter case marks the whole panel Blue; Save, by contrast, rewrites
                // every gauge.
                if (sPanel.IndexOf("F1ATRB") != -1)
                    PanelColor = PanelColor.Blue;
                else
                    PanelColor = PanelColor.Brown;

                return true;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }

        // Save method
        public bool Save(string FSPath)
        {
            // Error handling matches Load: the first exception ends Save with false, and no later
            // file is processed.
            try
            {
                // Check for configuration path
                string Path = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                Path += "\\Tellania";
                if (!Directory.Exists(Path))
                {
                    Directory.CreateDirectory(Path);
                }
                Path += "\\BraveRo ATR 72-500";
                if (!Directory.Exists(Path))
                {
                    Directory.CreateDirectory(Path);
                }
                Path += "\\ATR.cfg";

                // Save config
                IniFile ini = new IniFile(Path);
                // User settings go back to ATR.cfg under the Configuration, Displays, Sounds and
                // ConfigSave sections as integers and booleans.
                ini.SetIntValue("Configuration", "Startup", (int)Startup);
                ini.SetBoolValue("Configuration", "Reflections", Reflections);
                ini.SetIntValue("Configuration", "CabinSelection", (int)CabinType);
                ini.SetIntValue("Configuration", "Units", Units);
                ini.SetBoolValue("Configuration", "YDAutoOff", YDAutoOff);
                ini.SetBoolValue("Configuration", "APAutoOff", APAutoOff);
                ini.SetIntValue("Configuration", "RudderLimit", RudderLimit);
                ini.SetIntValue("Configuration", "AileronLimit", AileronLimit);
                ini.SetIntValue("Configuration", "ElevatorLimit", ElevatorLimit);
                ini.SetBoolValue("Configuration", "UseADCforGPS", ADCForGPS);
                ini.SetIntValue("Configuration", "FMSHotkey", Hotkey);
                ini.SetBoolValue("Configuration", "FMSShift", Shift);
                ini.SetBoolValue("Configuration", "FMSCtrl", Ctrl);

                ini.SetIntValue("Displays", "PFD", (int)Refresh[0]);
                ini.SetIntValue("Displays", "ND", (int)Refresh[1]);
                ini.SetIntValue("Displays", "VSI", (int)Refresh[2]);
                ini.SetIntValue("Displays", "MCDU", (int)Refresh[3]);
                ini.SetIntValue("Displays", "ADU", (int)Refresh[4]);
                ini.SetBoolValue("Displays", "LockAspectRatio", LockAspectRatio);

                ini.SetBoolValue("Sounds", "Copilot", Sound[0]);
                ini.SetIntValue("Sounds", "Copilot Volume", Volume[0]);
                ini.SetBoolValue("Sounds", "TCAS", Sound[1]);
                ini.SetIntValue("Sounds", "TCAS Volume", Volume[1]);
                ini.SetBoolValue("Sounds", "GPWS", Sound[2]);
                ini.SetIntValue("Sounds", "GPWS Volume", Volume[2]);
                ini.SetBoolValue("Sounds", "Warnings", Sound[3]);
                ini.SetIntValue("Sounds", "Warnings Volume", Volume[3]);
                ini.SetBoolValue("Sounds", "Ambient", Sound[4]);
                ini.SetIntValue("Sounds", "Ambient Volume", Volume[4]);

                ini.SetIntValue("ConfigSave", "VCTextures", (int)VCTextures);
                ini.SetIntValue("ConfigSave", "VCGauges", (int)VCGauges);

                // Seating chart
                for (int iRow = 0; iRow < 17; ++iRow)
                {
                    for (int iSeat = 0; iSeat < 4; ++iSeat)
                    {
                        string sKey = "Seat." + iRow.ToString() + "." + iSeat.ToString();
                        // Seats are written with the same row*4+seat layout that Load reads, as
                        // integer enum values.
                        ini.SetIntValue("ConfigSave", sKey, (int)Seat[iRow * 4 + iSeat]);
                    }
                }

                // Load aircraft.cfg and set the panel of each fltsim section
                ini = new IniFile(FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Aircraft.cfg");
                // The fltsim sections are numbered from 0 and walked until the first one without a
                // title, up to a cap of 1024; each gets panel set to W for the wide view or to an
                // empty value for standard.
                for (int iSection = 0; iSection < 1024; iSection++)
                {
                    string section = "fltsim." + Convert.ToString(iSection);
                    if (ini.HasValue(section, "title") != true)
                        break;

                    if (PanelView == PanelView.WideView)
                        ini.SetValue(section, "panel", "W");
                    else
                        ini.SetValue(section, "panel", "");
                }

                // Weight and balance
                string str = Convert.ToString(FwdCargo) + FwdCargoString;
                // Prepending the count to the remainder rebuilds the entry: FwdCargo 1000 with
                // ,23.2,0,0,Front Baggage writes 1000,23.2,0,0,Front Baggage.
                ini.SetValue("weight_and_balance", "station_load.3", str);
                str = Convert.ToString(AftCargo) + AftCargoString;
                ini.SetValue("weight_and_balance", "station_load.4", str);

                // Adjust weights for pax sections
                int iPAXA = 0;
                int iPAXB = 0;
                int iPAXC = 0;
                // Seat indices 0–19 (rows 0–4) feed section A, 20–47 (rows 5–11) feed section B
                // and 48–67 (rows 12–16) feed section C.
                for (int i = 0; i < 68; ++i)
                {
                    // Empty seats match no case and add 0.
                    int iWeight = 0;
                    switch (Seat[i])
                    {
                        // With the default chart, indices 0–19 hold 13 Male seats, so section A
                        // totals 13 × 185 = 2405.
                        case SeatType.Male:
                            iWeight = 185;
                            break;
                        case SeatType.Female:
                            iWeight = 155;
                            break;
                        case SeatType.Child:
                            iWeight = 90;
                            break;
                    }
                    if (i < 20)
                        iPAXA += iWeight;
                    if (i >= 20 && i < 48)
                        iPAXB += iWeight;
                    if (i >= 48)
                        iPAXC += iWeight;
                }
                // Only the leading load field of station_load.5 to .7 is replaced, and everything
                // from the first comma on is kept: 2407,13,0,0,PAX Section A becomes
                // 2405,13,0,0,PAX Section A with that total.
                string sPAXA = ini.GetStringValue("weight_and_balance", "station_load.5", "2407,13,0,0,PAX Section A");
                string sPAXB = ini.GetStringValue("weight_and_balance", "station_load.6", "4074,-2.2,0,0,PAX Section B");
                string sPAXC = ini.GetStringValue("weight_and_balance", "station_load.7", "2963,-18.2,0,0,PAX Section C");
                int pos = sPAXA.IndexOf(',');
                sPAXA = Convert.ToString(iPAXA) + sPAXA.Remove(0, pos);
                pos = sPAXB.IndexOf(',');
                sPAXB = Convert.ToString(iPAXB) + sPAXB.Remove(0, pos);
                pos = sPAXC.IndexOf(',');
                sPAXC = Convert.ToString(iPAXC) + sPAXC.Remove(0, pos);
                ini.SetValue("weight_and_balance", "station_load.5", sPAXA);
                ini.SetValue("weight_and_balance", "station_load.6", sPAXB);
                ini.SetValue("weight_and_balance", "station_load.7", sPAXC);

                // Load panel.cfg for the selected view
                if (PanelView == PanelView.WideView)
                    str = FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Panel.W\\panel.cfg";
                else
                    str = FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Panel\\panel.cfg";
                // The panel.cfg for the chosen view is edited first, and the standard panel.cfg is
                // edited again afterwards. With the wide view both folders get the color; with the
                // standard view the same file is processed twice.
                ini = new IniFile(str);

                // Panels
                for (int iWindow = 0; iWindow < 29; ++iWindow)
                {
                    // Sections window00 up to window28 are visited until the first one without an
                    // ident key, and gauge00 to gauge255 are tried in each; PadLeft adds a leading
                    // zero only below 10, so keys from 100 on have three digits.
                    string window = "window" + Convert.ToString(iWindow).PadLeft(2, '0');
                    if (!ini.HasValue(window, "ident"))
                        break;
                    for (int iGauge = 0; iGauge < 256; ++iGauge)
                    {
                        string gauge = "gauge" + Convert.ToString(iGauge).PadLeft(2, '0');
                        string gaugeString = ini.GetStringValue(window, gauge, "");
                        string newString = "";
                        // Brown turns F1ATRB! into F1ATR! and Blue does the reverse; because
                        // F1ATRB! does not contain F1ATR!, converting to blue leaves entries that
                        // are already blue unchanged.
                        if (PanelColor == PanelColor.Brown)
                            newString = gaugeString.Replace("F1ATRB!", "F1ATR!");
                        else
                            newString = gaugeString.Replace("F1ATR!", "F1ATRB!");
                        // Writing only non-empty, changed entries leaves absent gauge keys and
                        // unchanged lines alone.
                        if (gaugeString.Length != 0 && newString != gaugeString)
                            ini.SetValue(window, gauge, newString);
                    }
                }
                // VC panels
                for (int iWindow = 1; iWindow < 9; ++iWindow)
                {
                    // Virtual cockpit sections vcockpit01 to vcockpit08 are walked until one lacks
                    // a texture key, and each gets the same gauge rewrite.
                    string window = "vcockpit" + Convert.ToString(iWindow).PadLeft(2, '0');
                    if (!ini.HasValue(window, "texture"))
                        break;
                    for (int iGauge = 0; iGauge < 256; ++iGauge)
                    {
                        string gauge = "gauge" + Convert.ToString(iGauge).PadLeft(2, '0');
                        string gaugeString = ini.GetStringValue(window, gauge, "");
                        string newString = "";
                        if (PanelColor == PanelColor.Brown)
                            newString = gaugeString.Replace("F1ATRB!", "F1ATR!");
                        else
                            newString = gaugeString.Replace("F1ATR!", "F1ATRB!");
                        if (gaugeString.Length != 0 && newString != gaugeString)
                            ini.SetValue(window, gauge, newString);
                    }
                }

                // Load panel.cfg for Standard view
                str = FSPath + "SimObjects\\Airplanes\\BraveRo ATR 72-500\\Panel\\panel.cfg";
                // This standard panel.cfg is opened whatever PanelView holds.
                ini = new IniFile(str);

                // Panels
                for (int iWindow = 0; iWindow < 29; ++iWindow)
                {
                    string window = "window" + Convert.ToString(iWindow).PadLeft(2, '0');
                    if (!ini.HasValue(window, "ident"))
                        break;
                    for (int iGauge = 0; iGauge < 256; ++iGauge)
                    {
                        string gauge = "gauge" + Convert.ToString(iGauge).PadLeft(2, '0');
                        string gaugeString = ini.GetStringValue(window, gauge, "");
                        string newString = "";
                        if (PanelColor == PanelColor.Brown)
                            newString = gaugeString.Replace("F1ATRB!", "F1ATR!");
                        else
                            newString = gaugeString.Replace("F1ATR!", "F1ATRB!");
                        if (gaugeString.Length != 0 && newString != gaugeString)
                            ini.SetValue(window, gauge, newString);
                    }
                }
                // VC panels
                for (int iWindow = 1; iWindow < 9; ++iWindow)
                {
                    string window = "vcockpit" + Convert.ToString(iWindow).PadLeft(2, '0');
                    if (!ini.HasValue(window, "texture"))
                        break;
                    for (int iGauge = 0; iGauge < 256; ++iGauge)
                    {
                        string gauge = "gauge" + Convert.ToString(iGauge).PadLeft(2, '0');
                        string gaugeString = ini.GetStringValue(window, gauge, "");
                        string newString = "";
                        if (PanelColor == PanelColor.Brown)
                            newString = gaugeString.Replace("F1ATRB!", "F1ATR!");
                        else
                            newString = gaugeString.Replace("F1ATR!", "F1ATRB!");
                        if (gaugeString.Length != 0 && newString != gaugeString)
                            ini.SetValue(window, gauge, newString);
                    }
                }

                // Save reaches true only after ATR.cfg, Aircraft.cfg and both panel passes have
                // completed.
                return true;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }
    }
}
