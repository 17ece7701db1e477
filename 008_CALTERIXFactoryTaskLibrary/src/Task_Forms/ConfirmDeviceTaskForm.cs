/*
 * Shows a dialog that lists a device's identity fields in the embedded browser, with OK and Cancel
 * buttons that close it with the matching dialog result. The constructor builds a style sheet and
 * an HTML table, then gives both to the browser control.
 */
using System.Linq;
using System.Windows.Forms;
using CALTERIX.Misc;

namespace CALTERIX.Factory.TaskLibrary.Task_Forms
{
    public partial class ConfirmDeviceTaskForm : CALTERIX.WinForms.Forms.TIForm
    {
        /// <summary>
        /// A parameter passed as null leaves out its table row, while the Address row is always
        /// shown.
        /// </summary>
        public ConfirmDeviceTaskForm(string device_id, string mfr_id, string mfr_model, string mfr_revision, string mfr_location)
        {
            // Must run first, because tiWebBrowser1 is only created here.
            InitializeComponent();

            var style_sheet = string.Concat(
@"<style type='text/css'>",
@"BODY{         font-family: Tahoma;           font-size: 12pt;           padding-bottom: 5pt;}",
@"TABLE {           font-family: Tahoma;            font-size: 12pt; }",
@"TD{vertical-align: top;          padding-bottom: 10pt;           padding-right: 10pt;   }",
@"</style>");
            // For example, if only mfr_id is "X", the table holds the Address row and one MFR_ID
            // row.
            var body_html = string.Concat("<Body><Strong>Confirm Device:</strong><br></body><center><table><tr><td><strong>Address: </td><td>11d</td></tr>",

                device_id != null ? "<tr><td><strong>DEVICE_ID: </td><td>" + device_id + "</td></tr>" : "",
                mfr_id != null ? "<tr><td><strong>MFR_ID: </td><td>" + mfr_id + "</td></tr>" : "",
                mfr_model != null ? "<tr><td><strong>MFR_MODEL: </td><td>" + mfr_model + "</td></tr>" : "",
                mfr_revision != null ? "<tr><td><strong>MFR_REVISION: </td><td>" + mfr_revision + "</td></tr>" : "",
                mfr_location != null ? "<tr><td><strong>MFR_LOCATION: </td><td>" + mfr_location + "</td></tr>" : "",

            "</table>");

            tiWebBrowser1.Style_Sheet = style_sheet;

            tiWebBrowser1.Body_Html = body_html;

        }
    }

}
