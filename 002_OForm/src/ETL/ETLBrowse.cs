using System;
using System.Data;
using System.Windows.Forms;
using System.Xml.Linq;

namespace ETL
{
    public class ETLBrowse : Form
    {
        public void ShowBrowse(Control sender, XElement xstyle, DataTable dt) => throw new NotImplementedException("SKELETON");
    }
}
