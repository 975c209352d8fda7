/*
 * Lets the user choose a camera gain with a slider bounded by the given limits. The public gain
 * field follows every scroll, and Apply only closes the form, so the caller reads gain afterwards.
 */
using System;
using System.Windows.Forms;

namespace ASCOM.AVT
{
public partial class Camera_settings_Form : System.Windows.Forms.Form
{
    int gainmin;
    int gainmax;
    public int gain;
    public Camera_settings_Form(int GainMin, int GainMax, int Gain)
    {
        this.gainmax = GainMax;
        this.gainmin = GainMin;
        this.gain = Gain;
        InitializeComponent();
        this.Gain_Trackbar.Minimum = this.gainmin;
        this.GainMin_Label.Text = this.gainmin.ToString();
        this.Gainmax_label.Text = this.gainmax.ToString();
        this.Gain_Trackbar.Maximum = this.gainmax;
        // Gain must lie between GainMin and GainMax, or TrackBar.Value throws
        // ArgumentOutOfRangeException.
        this.Gain_Trackbar.Value = Gain;
        this.gain_Label.Text = Gain.ToString();

    }

    private void Gain_Trackbar_Scroll(object sender, EventArgs e)
    {
        this.gain_Label.Text = this.Gain_Trackbar.Value.ToString();
        this.gain = this.Gain_Trackbar.Value;
    }

    private void Apply_button_Click(object sender, EventArgs e)
    {
        this.Close();
    }
}
}
