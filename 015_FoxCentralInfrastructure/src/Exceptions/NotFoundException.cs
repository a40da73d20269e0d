/*
 * Exception that only passes a caller-supplied message on to Exception.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
	public class NotFoundException : Exception
	{
		public NotFoundException(string message) : base(message)
		{
			
		}
	}
}
