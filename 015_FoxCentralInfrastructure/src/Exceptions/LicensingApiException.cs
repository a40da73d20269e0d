/*
 * Base exception for licensing API errors, with an empty constructor and a message constructor
 * that the derived licensing exceptions build on.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
	public class LicensingApiException : Exception
	{
		public LicensingApiException()
		{

		}
		public LicensingApiException(string message) : base(message)
		{

		}
	}
}
