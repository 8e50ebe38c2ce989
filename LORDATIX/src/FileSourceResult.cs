/*
 * Outcome of a retrieval: a result code and a description, where a null argument becomes an empty
 * string.
 */
namespace LORDATIX
{
	public sealed class FileSourceResult
	{
		public eFileSourceResult Result { get; }

		public string Description { get; }

		public FileSourceResult(eFileSourceResult aResult, string aDescription = null)
		{
			if (aDescription == null)
			{
				this.Description = string.Empty;
			}
			else
			{
				this.Description = aDescription;
			}
			Result = aResult;
		}
	}
}
