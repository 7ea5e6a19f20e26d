/*
 * Base class for the service modules. The provider sets the request context after creating a
 * module, invokes one method, then reads the error slot. Each argument helper records a
 * KTML_ARGUMENT_* error tagged with ModuleID and the argument name and returns false, so a module
 * method can stop early and let the provider report the problem.
 */
namespace AlbeLio.WebControls.Modules
{
	using System;
	using System.Web;

	using AlbeLio.Common;
	using AlbeLio.Common.Lib;

	/// <summary>
	/// Summary description for GenericClass.
	/// </summary>
	public abstract class KtmlGenericModule
	{
		protected HttpContext context;
		protected KtmlError error;

		public virtual void SetContext(HttpContext context)
		{
			this.context = context;
		}

		public void SetError(KtmlError error)
		{
			this.error = error;
		}

		public KtmlError GetError()
		{
			return error;
		}

		
		/// <summary>
		/// Defaults to "", so error messages carry an empty module name unless a module sets it.
		/// </summary>
		public string ModuleID
		{
			get
			{
				return _moduleID;
			}
			set
			{
				_moduleID = value;
			}
		}

		protected bool IsArgumentSet (string argumentValueToTest, string argumentName)
		{
			if (argumentValueToTest == null)
			{
				KtmlError e = new KtmlError ("KTML_ARGUMENT_NOT_SET", new string[]{ModuleID, argumentName});
				SetError(e);
				return false;
			}
			return true;
		}

		/// <summary>
		/// A name is valid only when ReplaceSpecialChars would leave it unchanged; any character it
		/// would alter fails the test.
		/// </summary>
		protected bool IsArgumentValidFileName (string argumentValueToTest, string argumentName)
		{
			if (argumentValueToTest != KtFunctions.ReplaceSpecialChars(argumentValueToTest, "file"))
			{
				KtmlError e = new KtmlError ("KTML_ARGUMENT_INVALID", new string[]{ModuleID, argumentName});
				SetError(e);
				return false;
			}
			return true;
		}
		
		protected bool IsArgumentValidFolderName (string argumentValueToTest, string argumentName)
		{
			if (argumentValueToTest != KtFunctions.ReplaceSpecialChars(argumentValueToTest, "folder"))
			{
				KtmlError e = new KtmlError ("KTML_ARGUMENT_INVALID", new string[]{ModuleID, argumentName});
				SetError(e);
				return false;
			}
			return true;
		}

		/// <summary>
		/// A missing value records KTML_ARGUMENT_NOT_SET through IsArgumentSet rather than
		/// KTML_ARGUMENT_INVALID.
		/// </summary>
		protected bool IsArgumentBoolean (string argumentValueToTest, string argumentName)
		{
			if (!IsArgumentSet (argumentValueToTest, argumentName))
			{
				return false;
			}
			// Accepts "true" and "false" in any case.
			if (argumentValueToTest.ToLower()!= "true" && argumentValueToTest.ToLower() != "false")
			{
				KtmlError e = new KtmlError ("KTML_ARGUMENT_INVALID", new string[]{ModuleID, argumentName});
				SetError(e);
				return false;
			}
			return true;
		}

		protected bool IsArgumentInteger (string argumentValueToTest, string argumentName)
		{
			if (!IsArgumentSet (argumentValueToTest, argumentName))
			{
				return false;
			}
			// Convert.ToInt32 throws for text that is not an integer or lies outside the Int32
			// range, so "12" passes while "1.5" and "3000000000" fail.
			try 
			{
				Convert.ToInt32(argumentValueToTest.ToString());
			} 
			catch(Exception) 
			{
				KtmlError error = new KtmlError ("KTML_ARGUMENT_INVALID", new string[]{ModuleID,argumentName});
				SetError(error);
				return false;
			}
			return true;
		}

		private string _moduleID = "";
	}
}
