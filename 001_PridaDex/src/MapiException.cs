using System;

namespace PridaDex
{
	///<summary>
	/// Represents Mapi exception
	/// </summary>
	public class MapiException : Exception
	{
		///<summary>
		///</summary>
		///<param name="error"></param>
		public MapiException(string error) : base(error)
		{
		}
	}
}
