using System.Windows.Forms;
using wyDay.TurboActivate;
namespace Anesthesia
{
	public partial class FormAnestheticRecord : Form
	{
		///<summary>This is the anestheticRecordNum referenced by formV, so that formV knows the latest anestheticRecordNum.</summary>
		public static long anestheticRecordNum = 0;
		/// <summary>
		/// Static initializers run in textual order, so formV is built once with
		/// anestheticRecordNum still 0; later changes don't reach it.
		/// </summary>
		public static FormVSMDashboard formV = new FormVSMDashboard(string.Empty,anestheticRecordNum,true);

		/// <summary>
		/// Callback signature for work that runs once activation is confirmed.
		/// </summary>
		public delegate void TAIsActivatedDelegate();
		public static readonly TurboActivate turboActivate = new TurboActivate("YOUR_TURBOACTIVATE_VERSION_GUID",null);
	}
}
