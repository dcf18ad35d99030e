/*
 * Shows the main form off-screen, resizes it to three sizes and prints the bounds of the firmware
 * controls at each. At every size it checks that the firmware group and details fit inside their
 * containers. Any exception, including a clipping failure, reaches the outer catch, which prints
 * FAIL and sets exit code 1.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using _485_BurningTool;

class ResponsiveLayoutChecks {
 [STAThread]
 static void Main(){
  try{
  // Loads each requested assembly from the build folder, as an .exe for 485_BurningTool and as a
  // .dll otherwise.
  AppDomain.CurrentDomain.AssemblyResolve += (o,e)=>{var a=Assembly.LoadFrom(Path.GetFullPath("build/"+new AssemblyName(e.Name).Name+(new AssemblyName(e.Name).Name=="485_BurningTool"?".exe":".dll")));return a;};
  Application.EnableVisualStyles();
  Func<string,Control> find=null;
  using(var f=new Form1()){
   // The far negative location keeps the shown window off-screen while still creating and laying
   // out its controls.
   f.ShowInTaskbar=false;f.StartPosition=FormStartPosition.Manual;f.Location=new Point(-30000,-30000);f.Show();Application.DoEvents();
   find=n=>f.Controls.Find(n,true).Single();
   foreach(var size in new[]{new Size(1160,660),new Size(1500,850),new Size(1900,1000)}){
    // Pumping messages around PerformLayout lets the resize settle before bounds are read.
    f.Size=size;Application.DoEvents();f.PerformLayout();Application.DoEvents();
    var split=(SplitContainer)find("splitContainer2");var details=find("FirmwareDetails");var group=find("FirmwareGroup");var action=find("ActionLayout");
    Console.WriteLine("SIZE "+f.Size+" panel="+split.Panel1.ClientSize+" action="+action.Bounds+" group="+group.Bounds+" details="+details.Bounds+" firmware="+find("FirmwareLayout").Bounds);
    bool ok=group.Bottom<=split.Panel1.ClientSize.Height && details.Bottom<=details.Parent.ClientSize.Height && details.Parent.Bottom<=group.ClientSize.Height-group.Padding.Bottom;
    // Throwing skips any remaining sizes.
    if(!ok) throw new Exception("Firmware metadata is clipped at "+size);
    Console.WriteLine("PASS firmware metadata accessible at "+size);
   }
  }
  } catch(Exception p){Console.WriteLine("FAIL "+p.Message);Environment.ExitCode=1;}
 }
}
