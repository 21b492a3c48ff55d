namespace ScannerDashboardTab.UI.Controls.Model
{
	/// <summary>A computer whose disk service the client connects to.</summary>
	public interface IComputer
	{
		string Name { get; }
	}
}
