using System;
using System.Windows.Forms;

namespace BELVIFEN
{
	public partial class Form1 : Form
	{
		/// <summary>
		/// The licence holds only when its terms are agreed, it has been checked and its expiry
		/// date has not passed. Otherwise the user is told (unless quiet) and false is returned, so
		/// the job does not run.
		/// </summary>
		public bool license_test(bool quiet)
		{
			if(agreed && license_checked && expire_date != null && DateTime.Now <= (DateTime)expire_date)
			{
				return true;
			}
			if(!quiet)
			{
				MessageBox.Show("no valid license: this job cannot run", "license", MessageBoxButtons.OK);
			}
			return false;
		}
	}
}
