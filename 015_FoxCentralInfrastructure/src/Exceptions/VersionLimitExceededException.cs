/*
 * Exception that only forwards a caller-supplied message to Exception.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
	public class VersionLimitExceededException : Exception
	{
		public VersionLimitExceededException(string message) : base(message)
		{

		}
	}
}
