/*
 * Contract for a type that handles exporting a given DTM through one method.
 */
namespace Bentley.Civil.DTM {
	public interface IDTMExportProvider
	{
		void DTMExport(DTM dtm);
	}
}
