/*
 * Two exception types with identical shape for datastore failures. Each exposes the URI of the
 * failed HTTP response, taken from its inner exception when that is a WebException.
 */
using Newtonsoft.Json;
using System;
using System.Net;

namespace GallaLia.Exceptions
{
    public class DatastoreAuthException : Exception
    {
        public Uri ResponseUri
        {
            get
            {
                // ResponseUri is null unless InnerException is a WebException that carries a
                // response. An exception built without an inner one therefore reports null.
                WebException webEx = InnerException as WebException;
                if (webEx != null)
                {
                    return webEx.Response?.ResponseUri;
                }

                return null;
            }
        }

        public DatastoreAuthException()
        {
        }

        public DatastoreAuthException(string message) : base(message)
        {
        }

        public DatastoreAuthException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public class DatastoreInternalException : Exception
    {
        public Uri ResponseUri
        {
            get
            {
                // Same lookup as DatastoreAuthException, so a change to one belongs in the other.
                WebException webEx = InnerException as WebException;
                if (webEx != null)
                {
                    return webEx.Response?.ResponseUri;
                }

                return null;
            }
        }

        public DatastoreInternalException()
        {
        }

        public DatastoreInternalException(string message) : base(message)
        {
        }

        public DatastoreInternalException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
