namespace ASP
{
	/// <summary>
	/// The application class that the pages' ApplicationInstance properties name; ASP.NET builds
	/// its own from Global.asax at run time, which inherits IxviFen._1.Global like this one.
	/// </summary>
	public class global_asax : IxviFen._1.Global
	{
	}
}
