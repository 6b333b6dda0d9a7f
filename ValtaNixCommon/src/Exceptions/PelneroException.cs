/*
 * Declares four exception types that each take no arguments and add nothing to Exception, so a
 * catch block can tell the conditions apart only by the type it catches.
 */
using System;

namespace ValtaNix.Common.Exceptions
{
    public class DatabaseLockedException : Exception
    {
        public DatabaseLockedException()
        {
        }
    }
    
    public class InvalidAppointmentIDException : Exception
    {
        public InvalidAppointmentIDException()
        {
        }
    }

    public class InvalidAppointmentStatusIDException : Exception
    {
        public InvalidAppointmentStatusIDException()
        {
        }
    }

    public class InvalidTypeException : Exception
    {
        public InvalidTypeException()
        {
        }
    }
}
