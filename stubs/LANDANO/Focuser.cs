// Stand-in for the LANDANO focuser driver (with its SOLROREL focuser box) that 060's test window was written for; the
// driver is not in the project. An absolute focuser whose motor runs in-process at a fixed speed, with only the members
// that the window calls: the common members, MaxStep, MaxIncrement, StepSize, Position, IsMoving, Move, Halt,
// CommandBlind and the actions AGFbox (is a SOLROREL box attached), ComPort, FocusMotor, MoveTime (ms the last move
// took), LastCommand and LastMove (steps of the last move). Settings are kept in the Profile, edited by SetupDialog.
using System;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.LANDANO
{
    [ProgId("ASCOM.LANDANO.Focuser")]
    public class Focuser
    {
        const string Id = "ASCOM.LANDANO.Focuser";
        const double StepsPerSecond = 2000;
        static readonly string[] Keys = { "ComPort", "FocusMotor", "AGFbox", "MaxStep", "StepSize" };
        static readonly string[] Defaults = { "COM1", "Stepper", "True", "10000", "10" };
        readonly string[] settings = new string[Keys.Length];
        readonly Stopwatch clock = new Stopwatch();
        bool connected;
        int from, target, moveTime;
        string lastCommand = "", lastMove = "";

        public Focuser()
        {
            using (var p = new Profile { DeviceType = "Focuser" })
                for (int i = 0; i < Keys.Length; i++) settings[i] = p.GetValue(Id, Keys[i], "", Defaults[i]);
        }

        string Setting(string key) => settings[Array.IndexOf(Keys, key)];

        public bool Connected { get => connected; set => connected = value; }
        public string Description => "LANDANO absolute focuser (stand-in)";
        public string DriverInfo => "LANDANO focuser stand-in: motor in-process, " + StepsPerSecond + " steps/s";
        public string DriverVersion => "1.3";
        public int MaxStep => int.Parse(Setting("MaxStep"), CultureInfo.InvariantCulture);
        public int MaxIncrement => MaxStep;
        public double StepSize => double.Parse(Setting("StepSize"), CultureInfo.InvariantCulture);

        public int Position
        {
            get
            {
                Check("Position");
                if (!clock.IsRunning) return target;
                int run = (int)(clock.Elapsed.TotalSeconds * StepsPerSecond);
                if (run < Math.Abs(target - from)) return from + Math.Sign(target - from) * run;
                clock.Stop();
                moveTime = (int)(Math.Abs(target - from) * 1000 / StepsPerSecond);
                return target;
            }
        }

        public bool IsMoving => Position != target;

        public void Move(int position)
        {
            Check("Move");
            if (position < 0 || position > MaxStep) throw new InvalidValueException("Move", position.ToString(CultureInfo.InvariantCulture), "0", MaxStep.ToString(CultureInfo.InvariantCulture));
            from = Position;
            target = position;
            lastCommand = "Move " + position;
            lastMove = (target - from).ToString("+0;-0;0", CultureInfo.InvariantCulture);
            clock.Restart();
        }

        public void Halt()
        {
            target = Position;
            clock.Stop();
            moveTime = (int)clock.ElapsedMilliseconds;
            lastCommand = "Halt";
            lastMove = (target - from).ToString("+0;-0;0", CultureInfo.InvariantCulture);
        }

        // ":I#" initialises the SOLROREL box (all its outputs off); the box takes no other command here.
        public void CommandBlind(string command, bool raw = false)
        {
            Check("CommandBlind");
            if (Setting("AGFbox") != "True") throw new InvalidOperationException("No SOLROREL box is attached.");
            if (command != ":I#") throw new InvalidValueException("CommandBlind", command, ":I#");
            lastCommand = command;
        }

        public string Action(string actionName, string actionParameters)
        {
            switch (actionName)
            {
                case "AGFbox": case "ComPort": case "FocusMotor": return Setting(actionName);
                case "MoveTime": return moveTime.ToString(CultureInfo.InvariantCulture);
                case "LastCommand": return lastCommand;
                case "LastMove": return lastMove;
            }
            throw new ActionNotImplementedException(actionName);
        }

        void Check(string member)
        {
            if (!connected) throw new NotConnectedException(member + ": not connected");
        }

        // A plain dialog: one text box per setting, the box a check box; OK registers the driver and keeps them.
        public void SetupDialog()
        {
            using (var form = new Form { Text = "LANDANO Focuser Setup", Width = 300, Height = 60 + 28 * (Keys.Length + 1), FormBorderStyle = FormBorderStyle.FixedDialog })
            {
                var boxes = new Control[Keys.Length];
                for (int i = 0; i < Keys.Length; i++)
                {
                    form.Controls.Add(new Label { Text = Keys[i] == "AGFbox" ? "SOLROREL box" : Keys[i], Left = 10, Top = 12 + 28 * i, Width = 100 });
                    boxes[i] = Keys[i] == "AGFbox" ? new CheckBox { Checked = settings[i] == "True" } : (Control)new TextBox { Text = settings[i] };
                    boxes[i].SetBounds(120, 8 + 28 * i, 150, 22);
                    boxes[i].Name = Keys[i];
                    form.Controls.Add(boxes[i]);
                }
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Left = 120, Top = 8 + 28 * Keys.Length };
                form.Controls.Add(ok);
                form.AcceptButton = ok;
                if (form.ShowDialog() != DialogResult.OK) return;
                using (var p = new Profile { DeviceType = "Focuser" })
                {
                    p.Register(Id, "LANDANO Focuser");
                    for (int i = 0; i < Keys.Length; i++)
                    {
                        settings[i] = boxes[i] is CheckBox c ? c.Checked.ToString() : boxes[i].Text;
                        p.WriteValue(Id, Keys[i], settings[i]);
                    }
                }
            }
        }
    }
}
