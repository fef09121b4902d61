/*
 * Creates BaseException subtypes by reflection, picking the constructor that accepts the passed
 * arguments. The subtype needs a public constructor of that kind, otherwise
 * Activator.CreateInstance throws instead of returning an instance.
 */
using System;

namespace valvivex.Pdf.Utils.Exceptions
{
	public class Throw
	{
		protected Throw()
		{ }

		public static T Create<T>() where T : BaseException
		{
			return (T)Activator.CreateInstance(typeof(T));
		}

		public static T Create<T>(string message) where T : BaseException
		{
			return (T)Activator.CreateInstance(typeof(T), message);
		}

		public static T Create<T>(Exception ex) where T : BaseException
		{
			return (T)Activator.CreateInstance(typeof(T), ex);
		}

		public static T Create<T>(string message, Exception ex) where T : BaseException
		{
			return (T)Activator.CreateInstance(typeof(T), message, ex);
		}
	}
}
