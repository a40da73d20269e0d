/*
 * Exception type that only passes a caller-supplied message on to Exception.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
	public class BotflowPermissionException : Exception
	{
        public BotflowPermissionException(string message) : base(message)
        {

        }
    }
}
