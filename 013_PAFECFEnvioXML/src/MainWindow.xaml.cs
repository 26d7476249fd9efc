/*
 * Window whose constructor, when the shared App.mArgs start with RZ, opens a non-modal RZ progress
 * window built from arguments 1 to 4, with the last flag fixed to true.
 */
using PAFECF_EnvioXML.View;
using System;
using System.Windows;

namespace PAFECF_EnvioXML
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            // Indexes arg[0] directly, so at least one argument is required.
            string[] arg = App.mArgs;
            if(arg[0].Equals("RZ"))
            {
                EnviandoRZ_Aguarde eaRZ = new EnviandoRZ_Aguarde(arg[2].ToString(), Convert.ToInt16(arg[3].ToString()), arg[4].ToString(), true, arg[1].ToString(), true);
                eaRZ.Show();
            }

        }
    }
}
