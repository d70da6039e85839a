/*
 * Contract for a type that receives a DTM through DTMImport.
 */
namespace Bentley.Civil.DTM {
	public interface IDTMImportProvider
	{
		void DTMImport(DTM dtm);
	}
}
