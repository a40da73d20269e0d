// Stand-in for System.ServiceProcess.TimeoutException (thrown when a service does not reach a status in time).
namespace System.ServiceProcess
{
    public class TimeoutException : SystemException
    {
        public TimeoutException(string message) : base(message)
        {
        }
    }
}
