using System;
using System.Reflection;

namespace Evdavia.NET
{
    /// <summary>
    /// Provides common COM connection routines.
    /// </summary>
    internal abstract class SharedCOMRoutines
    {
        /// <summary>
        /// Returns the COM object aas well as it ObjType(Type)
        /// </summary>
        public static object GetCOMLibrary(string classID, ref Type objType)
        {
            // Creates a new COM instance from a ProgID and passes its Type back through objType,
            // because the caller needs that Type to invoke members late-bound.
            object createdType = null;
            Type comType = null;

            try
            {
                // CreateObject finds the class by its ProgID (through COM, or under Mono among the
                // assemblies beside the caller) and throws when there is none.
                createdType = Microsoft.VisualBasic.Interaction.CreateObject(classID);
                comType = createdType.GetType();

                // objType is assigned only after creation succeeds, so on failure the caller's
                // variable keeps its old value.
                objType = comType;

                return createdType;
            }
            catch (Exception ex)
            {
                // Load and creation failures are both rewrapped with the ProgID and the inner
                // message only.
                throw (new Exception(string.Format("Could not Create Object {0}. The error returned was:" + System.Environment.NewLine + System.Environment.NewLine + "{1}", classID, ex.Message)));

            }
            finally
            {
                // These assignments clear local references only; the returned object stays alive.
                comType = null;
                createdType = null;
            }
        }

        /// <summary>
        /// Calls the given method in the instantiated COM object.
        /// </summary>
        /// <param name="classID">The object type of the COM object.</param>
        /// <param name="methodName">The name of the method or associated property to call.</param>
        /// <param name="args">Any parameters that need to be passed along with the call.</param>
        public static object CallCOMObjectMethod(string classID, string methodName, object[] args)
        {
            // Each call creates a new COM instance, so no state carries over from one call to the
            // next.
            return (CallCOMObjectProc(classID, methodName, BindingFlags.InvokeMethod, args));
        }

        /// <summary>
        /// Method allowing direct invocation of the object\'s different method types.
        /// </summary>
        private static object CallCOMObjectProc(string classID, string methodName, BindingFlags procType, object[] args)
        {
            object objCOMType = null;
            Type ObjType = null;
            object ReturnObj = null;

            // Any creation error surfaces from here already wrapped, and the instance is never
            // released explicitly.
            objCOMType = SharedCOMRoutines.GetCOMLibrary(classID, ref ObjType);

            // The member is resolved by name at run time, so a misspelled name or a wrong argument
            // count fails only when this line runs.
            ReturnObj = ObjType.InvokeMember(methodName, procType, null, objCOMType, args);

            return ReturnObj;
        }
    }
}
