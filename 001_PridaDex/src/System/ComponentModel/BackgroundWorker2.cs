using System.Windows.Forms;
using System.ComponentModel;

namespace System.ComponentModel {
  [ToolboxItem(false)]
  public class BackgroundWorker2 : BackgroundWorker {
    protected override void OnRunWorkerCompleted(RunWorkerCompletedEventArgs e) {
      // DoWork errors reach NorteRen before the normal completion handlers run.
      if (e.Error != null) PridaDex.ExceptionHandler.HandleException(e.Error);
      base.OnRunWorkerCompleted(e);
    }
  }
}
