/*
 * Exception with no message or data, distinguished from other errors only by its type.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
	public class LicenseDeactivationException : Exception
	{
		public LicenseDeactivationException() {

		}
	}
}
