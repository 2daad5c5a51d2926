/*
 * Declares an internal class whose only member is a parameterless constructor that does nothing.
 */
using Galdenix;
using System.Windows.Forms;

using MeGrid;
namespace ETLFrags.Class
{
     internal class DGCells
    {
        public DGCells()
        {

           

        }

    }  
}
