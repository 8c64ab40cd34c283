using System.Windows.Forms;
using System;

namespace ScreenLog
{
    public class clsScreenLog
    {
        private const int m_MaxRows = 25;
        private string[] m_Msgs = new string[m_MaxRows];

        /// <summary>
        /// constructor
        /// </summary>	
        public clsScreenLog()
        {
            // Empty slots show as blank lines above the first messages.
            for (int i = 0; i < m_MaxRows; i++)
            {
                m_Msgs[i] = "";
            }
        }

        /// <summary>
        /// post to form
        /// </summary>	
        public void PostMessageToForm(string Msg, Label lbl)
        {

            /// <summary>
            /// avoid nulls
            /// </summary>	
            if(Msg ==null) return;
            // Blank messages leave both the log and the label unchanged.
            if(Msg.Trim().Length==0) return;

            int i;

            string OutputText = "";

            /// <summary>
            /// start at the end and move to the top 
            /// </summary>	
            for (i = 0; i < m_MaxRows - 1; i++)
            {
                // Shifting each entry up one slot drops the oldest at index 0, and building the
                // text in the same pass puts the oldest first and the newest last.
                m_Msgs[i] = m_Msgs[i + 1];
                OutputText = OutputText + m_Msgs[i] + "\n";
            }

            DateTime d = DateTime.Now;

            /// <summary>
            /// add to end, add to text
            /// </summary>	
            m_Msgs[m_MaxRows - 1] = d.ToString() + ": " + Msg;
            OutputText = OutputText + m_Msgs[m_MaxRows - 1];


            /// <summary>
            /// update screen text display
            /// </summary>	
            lbl.Text = OutputText;

        }
    }
}
