using System.ComponentModel;
using System.Configuration.Install;


namespace RobotInstallActions
{
    public partial class RobotConfigurer
	{
		#region Designer Component Code
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		#endregion
	}
}
