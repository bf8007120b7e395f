namespace MIVERIX.Data.AnalysisServices
{
	/// <summary>
	/// The STATUS that stp_validateDimension and stp_validateMember return for each dimension and
	/// member: none (full access), denied, KPIs only, partial (only some descendants allowed).
	/// </summary>
	public enum Status
	{
		SBSS_NONE = 0,
		SBSS_DENIED = 1,
		SBSS_KPIS_ONLY = 2,
		SBSS_PARTIAL = 3
	}
}
