using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace WindowsApplication1
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public class Form1 : System.Windows.Forms.Form
    {

        public Form1()
        {
            InitializeComponent();
        }

        // Form overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            Button1 = new System.Windows.Forms.Button();
            SuspendLayout();
            // 
            // Button1
            // 
            Button1.Location = new System.Drawing.Point(8, 11);
            Button1.Name = "Button1";
            Button1.Size = new System.Drawing.Size(89, 24);
            Button1.TabIndex = 0;
            Button1.Text = "Button1";
            Button1.UseVisualStyleBackColor = true;
            // 
            // Form1
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(587, 262);
            Controls.Add(Button1);
            Name = "Form1";
            Text = "Form1";
            ResumeLayout(false);
        }

        internal virtual Button Button1
        {
            get
            {
                return _Button1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler obj = Button1_Click;
                if (_Button1 != null)
                {
                    _Button1.Click -= obj;
                }

                _Button1 = value;
                if (_Button1 != null)
                {
                    _Button1.Click += obj;
                }
            }
        }

        [AccessedThroughProperty("Button1")]
        private Button _Button1;

        public string X;

        public string Y;

        public string Z;

        public string I;

        public string J;

        public string K;

        public string R;

        public string F;

        public string oldF;

        public int S;

        public int T;

        public int G;

        public int Direction;

        public string Gcode;

        public int WriteCode;

        public System.IO.StreamReader fileReader;

        private void Button1_Click(object sender, EventArgs e)
        {
            Button1.Enabled = false;
            Button1.Text = "wait";
            oldF = null;   // Each run is a new program, so its first feed move writes F again
            System.IO.StreamWriter gcodeWriter = null;
            string fileCL = "ncvout.cl";
            string CLFilePath;
            string fileGcode = "Gcode.txt";
            string GCFilePath;

            CLFilePath = "C:\\Program Files\\procad\\Verify\\";
            GCFilePath = @"C:\Users\cncuser\Documents\Procad-CL\";

            try
            {
                
                fileReader = My.MyProject.Computer.FileSystem.OpenTextFileReader(CLFilePath + fileCL);
                gcodeWriter = My.MyProject.Computer.FileSystem.OpenTextFileWriter(GCFilePath + fileGcode, false);

           

                while (!fileReader.EndOfStream)  // End the reading when there are no more lines
                {
                    string s = fileReader.ReadLine();
                    
                    // Parse the line
                    WriteCode = ParseLine(s, 4);

                    if (WriteCode == 1) { gcodeWriter.WriteLine(Gcode); }

                  
                }

                // Be sure to add the end of file marker
                gcodeWriter.WriteLine("M30");


                fileReader.Close();  // Close the input file
                gcodeWriter.Close();   // Close the output file
                Button1.Enabled = true;
                Button1.Text = "Ready";
            }
            catch (Exception ex)
            {
                // Close what was opened so the files are free and what was written is kept
                fileReader?.Close();
                gcodeWriter?.Close();
                Button1.Enabled = true;
                Button1.Text = "Button1";
                Interaction.MsgBox("I ran into an error" + "\r\n" + ex.Message, MsgBoxStyle.OkOnly);
            }
        }

        private int ParseLine(string CLLine, int nDigits)
        {
            string commandWord;
            int Pos;
            int result;
            string dTemp;

            // Remove the part numbers, line numbers and block numbers
                var lineData = Strings.Mid(CLLine, 6);

                commandWord = Strings.UCase(Strings.Trim(Strings.Left(lineData, 6)));  // Get the possible command words

                //  Select case to determine what was found
                switch (commandWord ?? "")
                {
                    case "LOADTL":
                        {
                            // Get the tool numbers
                            T = (int)Math.Round(Conversion.Val(Strings.Mid(lineData, 8, Strings.Len(lineData) - 7)));
                            result = 1;  // Signal to write the line
                            Gcode = "M06 T" + T;
                            break;
                        }

                    case "SPINDL":
                        {
                            // Get the spindle speed
                            dTemp = Strings.Trim(Strings.UCase(Strings.Mid(lineData, 8, 4)));

                            if (dTemp == "CLW")
                            {
                                Direction = 3;    // M3
                            }
                            else
                            {
                                Direction = 4;    // M4
                            }

                            S = (int)Math.Round(Conversion.Val(Strings.UCase(Strings.Mid(lineData, 13, Strings.Len(lineData) - 12))));

                            result = 1;    // Signal to write the CAD software line
                            Gcode = "M" + Direction + " S" + S;
                            break;
                        }

                    case "RAPID":
                        {
                            G = 0;

                            result = 0;    // Signal not to write the line

                            break;
                        }

                    case "FEDRAT":
                        {
                            // Get the feed rate
                            G = 1;

                            F = this.Round(Conversion.Val(Strings.UCase(Strings.Mid(lineData, 13, Strings.Len(lineData) - 12))), nDigits);

                            result = 0;   // this is needed for the Gcode
                            break;
                        }

                    case "GOTO":
                        {
                            // Get the coordinates
                            dTemp = Strings.Right(lineData, Strings.Len(lineData) - 8); // should be the coordinates

                            // Parse the X position
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            X = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the X position

                            // Parse the Y position
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            Y = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the Y position

                            // Parse the Z position
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            Z = Round(Conversion.Val(dTemp), nDigits);
                            result = 1;   // Signal to write the line

                            // This should already be set with a feedrate command
                            if (G != 0) { G = 1; }
                       
                            Gcode = "G" + G + " X" + X + " Y" + Y + " Z" + Z;

                            if (G == 1)
                            {
                                if (oldF != F)
                                {
                                    Gcode += " F" + F;
                                    oldF = F;
                                }
                            }
             
                            break;
                        }

                    case "CIRCLE":
                        {
                            // Get the coordinates
                            // CIRCLE/0.8000, 0.3000, 1.1498,-1.0000,0.3000,0.0000, 0.3500
                            dTemp = Strings.Right(lineData, Strings.Len(lineData) - 7); // should be the coordinates

                            // Parse the X position of the center
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            X = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the X position

                            // Parse the Y position of the center
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            Y = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the Y position

                            // Parse the Z position of the center
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            Z = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the Z position

                            // Parse the I position of the vector
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            I = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the I position

                            // Parse the J position of the vector
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            J = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the J position

                            // Parse the K position of the vector
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            K = Round(Conversion.Val(Strings.Left(dTemp, Pos - 1)), nDigits);
                            dTemp = Strings.Right(dTemp, Strings.Len(dTemp) - Pos);               // Remove the K position

                            // Parse the Radius 
                            Pos = Strings.InStr(dTemp, ",", Microsoft.VisualBasic.CompareMethod.Binary);
                            R = Round(Conversion.Val(dTemp), nDigits);

                            // The next record is the end point of the arc: parse it as a GOTO for X, Y and Z,
                            // keeping the feed this arc has to write
                            dTemp = oldF;
                            ParseLine(fileReader.ReadLine(), nDigits);
                            oldF = dTemp;

                            result = 1;   // Set the signal to write the CAD software line

                            if (Conversion.Val(K) > 0)
                            {
                                G = 3;

                            }

                            if (Conversion.Val(K) < 0)
                            {
                                G = 2;

                            }


                            Gcode = "G" + G + " X" + X + " Y" + Y + " Z" + Z + " R" + R;

                            if (oldF != F)
                            {
                                Gcode += " F" + F;
                                oldF = F;
                            }


                            break;
                        }

                    default:
                        {
                            result = 0;   // Signal not to write the CAD software line

                            break;
                        }
                }

            return result;
        }

        /// <summary>
        /// Round a positive or negative number to nDigits
        /// </summary>
        /// <param name="nn"></param>
        /// <param name="nDigits"></param>
        /// <returns></returns>
        public string Round(double nn, int nDigits)
        {
            // Round the closest value
            string result = (Conversion.Int(nn * Math.Pow(10, nDigits) + 0.5d) / Math.Pow(10, nDigits)).ToString(System.Globalization.CultureInfo.InvariantCulture);

            if ((Conversion.Val(result) >= 0) | (Conversion.Val(result) <= -1))
            {
                if (Strings.InStr(result, ".", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
                {
                    result = result + ".";       // Give me a decimal for legibility 1. vs 1
                }
            }

            return result;

        }
    }
}
