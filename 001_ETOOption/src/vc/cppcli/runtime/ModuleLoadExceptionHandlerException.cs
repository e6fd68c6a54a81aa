/*
 * Exception that carries a second, nested exception beside the usual inner one, keeps it through
 * serialization and prints both in ToString. GetObjectData writes the nested exception under the
 * key "NestedException", and the serialization constructor reads it back under the same key, so
 * the two must stay in step.
 */
using System;
using System.Security;
using System.Security.Permissions;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.IO.Compression;


namespace vc.cppcli.runtime
{
	[Serializable]
	internal class ModuleLoadExceptionHandlerException : ModuleLoadException
	{
		/// <summary>
		/// Placeholders: 0 is the exception type, 1 the message, 2 the inner exception text and 3
		/// the nested exception text.
		/// </summary>
		private const string formatString = "\n{0}: {1}\n--- Start of primary exception ---\n{2}\n--- End of primary exception ---\n\n--- Start of nested exception ---\n{3}\n--- End of nested exception ---\n";

		private Exception nestedException;

		public Exception NestedException
		{
			get
			{
				return this.nestedException;
			}
			set
			{
				this.nestedException = value;
			}
		}

		protected ModuleLoadExceptionHandlerException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			this.NestedException = (Exception)info.GetValue("NestedException", typeof(Exception));
		}

		public ModuleLoadExceptionHandlerException(string message, Exception innerException, Exception nestedException) : base(message, innerException)
		{
			this.NestedException = nestedException;
		}

		/// <summary>
		/// A null inner exception, nested exception or message becomes an empty string, leaving
		/// that section blank between its markers.
		/// </summary>
		public override string ToString()
		{
			string inner;
			if (this.InnerException != null)
			{
				inner = this.InnerException.ToString();
			}
			else
			{
				inner = string.Empty;
			}
			string nested;
			if (this.NestedException != null)
			{
				nested = this.NestedException.ToString();
			}
			else
			{
				nested = string.Empty;
			}
			object[] array = new object[4];
			array[0] = base.GetType();
			array[1] = this.Message ?? string.Empty;
			array[2] = inner ?? string.Empty;
			array[3] = nested ?? string.Empty;
			return string.Format(formatString, array);
		}

		/// <summary>
		/// Calls the base first so the standard exception fields are stored before the nested one
		/// is added.
		/// </summary>
		[SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData(info, context);
			Exception exception = this.NestedException;
			info.AddValue("NestedException", exception, typeof(Exception));
		}
	}
}
