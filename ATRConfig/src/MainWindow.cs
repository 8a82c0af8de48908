/*
 * Builds a tabbed settings form whose controls mirror the fields of one CATRConfig. The
 * constructor lays out six tabs and wires the buttons, then reads the setup path from the
 * registry, loads the config from it and copies it into the controls with ShowValues. TakeValues
 * copies the controls back into the same config, and OK saves it to that path, closing only when
 * Save reports success. Cancel closes without taking any values, and Default resets the config and
 * redisplays it without saving. Each page's Tag counts its rows, so Row can stack controls one
 * below another.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ATRConfig
{
    /// <summary>
    /// The settings window: shows every value of one CATRConfig, loaded from and saved to the
    /// simulator folder that the registry names.
    /// </summary>
    public class MainWindow : Form
    {
        /// <summary>
        /// Row labels for the five refresh boxes; index i here matches refresh[i] and
        /// config.Refresh[i].
        /// </summary>
        static readonly string[] DisplayNames = { "PFD", "ND", "VSI", "MCDU", "ADU" };
        /// <summary>
        /// Row labels for the five sound rows; index i matches sound[i], volume[i], config.Sound[i]
        /// and config.Volume[i].
        /// </summary>
        static readonly string[] SoundNames = { "Copilot", "TCAS", "GPWS", "Warnings", "Ambient" };

        /// <summary>
        /// Empty when the registry value is missing or not a string. It is assigned after the
        /// buttons are built, which works because the OK handler reads it only when clicked.
        /// </summary>
        readonly string fsPath;
        readonly CATRConfig config = new CATRConfig();
        readonly TabControl tabs = new TabControl { Dock = DockStyle.Fill };

        readonly ComboBox startup = Choices(Enum.GetValues(typeof(StartupType)));
        readonly ComboBox cabinType = Choices(Enum.GetValues(typeof(CabinType)));
        /// <summary>
        /// Units offers the plain integers 0 and 1, so ShowValues and Pick handle config.Units as a
        /// boxed int rather than an enum.
        /// </summary>
        readonly ComboBox units = Choices(new[] { 0, 1 });
        readonly ComboBox vcTextures = Choices(Enum.GetValues(typeof(VCTexture)));
        readonly ComboBox vcGauges = Choices(Enum.GetValues(typeof(VCGauge)));
        readonly ComboBox panelView = Choices(Enum.GetValues(typeof(PanelView)));
        readonly ComboBox panelColor = Choices(Enum.GetValues(typeof(PanelColor)));
        readonly ComboBox[] refresh = new ComboBox[5];
        /// <summary>
        /// Seventeen rows of four seats; seat s of row r, both counted from zero, sits at index r *
        /// 4 + s, e.g. row 2 seat 3 is index 11.
        /// </summary>
        readonly ComboBox[] seats = new ComboBox[68];
        readonly CheckBox reflections = new CheckBox(), ydAutoOff = new CheckBox(), apAutoOff = new CheckBox(),
            adcForGps = new CheckBox(), lockAspectRatio = new CheckBox(),
            shift = new CheckBox { Text = "Shift" }, ctrl = new CheckBox { Text = "Ctrl" };
        readonly CheckBox[] sound = new CheckBox[5];
        /// <summary>
        /// The limits run from 0 to 16384 in steps of 1024 and cargo up to 100000 by ones; Number
        /// leaves Minimum at its default of 0.
        /// </summary>
        readonly NumericUpDown rudderLimit = Number(16384, 1024), aileronLimit = Number(16384, 1024),
            elevatorLimit = Number(16384, 1024), fwdCargo = Number(100000, 1), aftCargo = Number(100000, 1);
        readonly NumericUpDown[] volume = new NumericUpDown[5];
        /// <summary>
        /// Read-only, so typing cannot change the text; the key code itself is kept in Tag.
        /// </summary>
        readonly TextBox hotkey = new TextBox { ReadOnly = true, Width = 105 };
        readonly Label dow = new Label(), mtow = new Label();

        public MainWindow()
        {
            Text = "ATR Configuration";
            ClientSize = new Size(600, 650);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;

            TabPage page = Page("General");
            Row(page, "Startup", startup);
            Row(page, "Reflections", reflections);
            Row(page, "Cabin", cabinType);
            Row(page, "Units", units);
            Row(page, "Yaw damper auto off", ydAutoOff);
            Row(page, "Autopilot auto off", apAutoOff);
            Row(page, "ADC for GPS", adcForGps);
            Row(page, "FMS hot key", hotkey, shift, ctrl);
            // Stores the pressed key's code in Tag for TakeValues and shows its name, e.g. F7 for
            // Keys.F7; suppressing the key press keeps the character out of the box.
            hotkey.KeyDown += (sender, e) =>
            {
                hotkey.Tag = (int)e.KeyCode;
                hotkey.Text = e.KeyCode.ToString();
                e.SuppressKeyPress = true;
            };

            page = Page("Controls");
            Row(page, "Rudder limit", rudderLimit);
            Row(page, "Aileron limit", aileronLimit);
            Row(page, "Elevator limit", elevatorLimit);

            page = Page("Displays");
            for (int i = 0; i < 5; ++i)
                Row(page, DisplayNames[i], refresh[i] = Choices(Enum.GetValues(typeof(RefreshRate))));
            Row(page, "Lock aspect ratio", lockAspectRatio);

            page = Page("Sounds");
            for (int i = 0; i < 5; ++i)
                Row(page, SoundNames[i], sound[i] = new CheckBox { Text = "On" }, volume[i] = Number(100, 1));

            page = Page("Panel");
            Row(page, "VC textures", vcTextures);
            Row(page, "VC gauges", vcGauges);
            Row(page, "Panel view", panelView);
            Row(page, "Panel color", panelColor);

            page = Page("Load");
            // Four seat boxes are built before the row is laid out, so all four share one line of
            // the page.
            for (int row = 0; row < 17; ++row)
            {
                for (int seat = 0; seat < 4; ++seat)
                    seats[row * 4 + seat] = Choices(Enum.GetValues(typeof(SeatType)));
                Row(page, "Row " + (row + 1), seats[row * 4], seats[row * 4 + 1], seats[row * 4 + 2], seats[row * 4 + 3]);
            }
            Row(page, "Forward cargo", fwdCargo);
            Row(page, "Aft cargo", aftCargo);
            // DOW and MTOW are labels: ShowValues displays them, but TakeValues never writes them
            // back.
            Row(page, "DOW", dow);
            Row(page, "MTOW", mtow);

            // Right-to-left flow puts the first button added, Cancel, at the far right, with OK
            // and then Default to its left.
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            buttons.Controls.Add(NewButton("Cancel", Close));
            buttons.Controls.Add(NewButton("OK", () =>
            {
                // Controls are copied into config first so Save writes what is on screen; a failed
                // Save leaves the window open with the edits kept.
                TakeValues();
                if (config.Save(fsPath))
                    Close();
            }));
            buttons.Controls.Add(NewButton("Default", () =>
            {
                // Changes only the in-memory config; nothing is written until OK.
                config.Default();
                ShowValues();
            }));
            Controls.Add(tabs);
            Controls.Add(buttons);

            // The path is read only after the controls exist; Load then fills config and
            // ShowValues fills the controls, so the window opens showing the stored values.
            fsPath = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft Games\Flight Simulator\10.0", "SetupPath", null) as string ?? "";
            config.Load(fsPath);
            ShowValues();
        }

        void ShowValues()
        {
            startup.SelectedItem = config.Startup;
            reflections.Checked = config.Reflections;
            cabinType.SelectedItem = config.CabinType;
            units.SelectedItem = config.Units;
            ydAutoOff.Checked = config.YDAutoOff;
            apAutoOff.Checked = config.APAutoOff;
            adcForGps.Checked = config.ADCForGPS;
            hotkey.Tag = config.Hotkey;
            // Setting Tag here as well as Text means TakeValues, which casts Tag to int, finds a
            // key code even when no key has been pressed.
            hotkey.Text = ((Keys)config.Hotkey).ToString();
            shift.Checked = config.Shift;
            ctrl.Checked = config.Ctrl;
            ShowNumber(rudderLimit, config.RudderLimit);
            ShowNumber(aileronLimit, config.AileronLimit);
            ShowNumber(elevatorLimit, config.ElevatorLimit);
            for (int i = 0; i < 5; ++i)
            {
                refresh[i].SelectedItem = config.Refresh[i];
                sound[i].Checked = config.Sound[i];
                ShowNumber(volume[i], config.Volume[i]);
            }
            lockAspectRatio.Checked = config.LockAspectRatio;
            vcTextures.SelectedItem = config.VCTextures;
            vcGauges.SelectedItem = config.VCGauges;
            panelView.SelectedItem = config.PanelView;
            panelColor.SelectedItem = config.PanelColor;
            for (int i = 0; i < 68; ++i)
                seats[i].SelectedItem = config.Seat[i];
            ShowNumber(fwdCargo, config.FwdCargo);
            ShowNumber(aftCargo, config.AftCargo);
            dow.Text = config.DOW.ToString();
            mtow.Text = config.MTOW.ToString();
        }

        void TakeValues()
        {
            // Each drop-down goes through Pick, so a box with no selection keeps the config's
            // current value instead of writing null.
            config.Startup = Pick(startup, config.Startup);
            config.Reflections = reflections.Checked;
            config.CabinType = Pick(cabinType, config.CabinType);
            config.Units = Pick(units, config.Units);
            config.YDAutoOff = ydAutoOff.Checked;
            config.APAutoOff = apAutoOff.Checked;
            config.ADCForGPS = adcForGps.Checked;
            config.Hotkey = (int)hotkey.Tag;
            config.Shift = shift.Checked;
            config.Ctrl = ctrl.Checked;
            config.RudderLimit = (int)rudderLimit.Value;
            config.AileronLimit = (int)aileronLimit.Value;
            config.ElevatorLimit = (int)elevatorLimit.Value;
            for (int i = 0; i < 5; ++i)
            {
                config.Refresh[i] = Pick(refresh[i], config.Refresh[i]);
                config.Sound[i] = sound[i].Checked;
                config.Volume[i] = (int)volume[i].Value;
            }
            config.LockAspectRatio = lockAspectRatio.Checked;
            config.VCTextures = Pick(vcTextures, config.VCTextures);
            config.VCGauges = Pick(vcGauges, config.VCGauges);
            config.PanelView = Pick(panelView, config.PanelView);
            config.PanelColor = Pick(panelColor, config.PanelColor);
            for (int i = 0; i < 68; ++i)
                config.Seat[i] = Pick(seats[i], config.Seat[i]);
            config.FwdCargo = (int)fwdCargo.Value;
            config.AftCargo = (int)aftCargo.Value;
        }

        /// <summary>
        /// Starts the page's row counter in Tag at 0, which Row's cast to int relies on.
        /// </summary>
        TabPage Page(string title)
        {
            var page = new TabPage(title) { AutoScroll = true, Tag = 0 };
            tabs.TabPages.Add(page);
            return page;
        }

        // Lays out one labelled row of the page, below the rows it already has.
        static void Row(TabPage page, string label, params Control[] controls)
        {
            // Rows are 27 pixels apart below a top margin of 10, e.g. the third row (Tag 2) sits
            // at y 64, and its label is nudged 3 pixels down to line up with the controls.
            int y = 10 + 27 * (int)page.Tag;
            page.Tag = (int)page.Tag + 1;
            page.Controls.Add(new Label { Text = label, Location = new Point(10, y + 3), AutoSize = true });
            for (int i = 0; i < controls.Length; ++i)
            {
                // Controls start at x 140 and step 110 apart, e.g. the four seat boxes at 140,
                // 250, 360 and 470; with a width of 105 that leaves 5 pixels between them.
                controls[i].Location = new Point(140 + 110 * i, y);
                page.Controls.Add(controls[i]);
            }
        }

        static ComboBox Choices(Array items)
        {
            // DropDownList forbids free text, so the selection is always one of the added items or
            // none.
            var box = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 105 };
            foreach (object item in items)
                box.Items.Add(item);
            return box;
        }

        // A stored number that is not one of the choices leaves no selection and keeps its value.
        static T Pick<T>(ComboBox box, T current)
        {
            return box.SelectedItem is T value ? value : current;
        }

        static NumericUpDown Number(int maximum, int step)
        {
            return new NumericUpDown { Maximum = maximum, Increment = step, Width = 105 };
        }

        static void ShowNumber(NumericUpDown number, int value)
        {
            // NumericUpDown.Value throws when set outside Minimum to Maximum, so the stored value
            // is clamped first, e.g. a volume of 150 shows as 100 and a negative cargo as 0.
            number.Value = Math.Max(number.Minimum, Math.Min(number.Maximum, value));
        }

        static Button NewButton(string text, Action click)
        {
            var button = new Button { Text = text };
            // The handler drops the sender and event arguments so callers can pass a plain Action
            // such as Close.
            button.Click += (sender, e) => click();
            return button;
        }
    }
}
