namespace Bentley.EC.DBStructure
{    
	/// <summary>
	/// SQL Reserved Words (Incomplete)
	/// </summary>
	public enum SQLReservedWord
	{
		SELECT,
		INSERT,
		UPDATE,
		DELETE,
		FROM,
		INTO,
		SET,
		WHERE,
		ON,
		INNER,
		JOIN,
		AS,
		VALUES,
		COUNT
		
	}  


}
