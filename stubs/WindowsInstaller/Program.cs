// Stands in for Windows Installer (msi.dll), the host that runs the managed custom actions of
// MovNextSetupCustomAction1 as immediate actions. Like the installer it hands DTF's own
// CustomActionProxy a session handle and the remoting delegate through which DTF makes its MSI
// calls, and answers those calls from the session's property table and the records it creates.
// Only the MSI calls DTF makes for these custom actions are answered; any other gets an error code.
//
// Usage: mono WindowsInstaller.exe <CustomActionMethod> [NAME=VALUE ...]
// Prints each log line ("Log: ..."), each DoAction ("DoAction: ..."), then the final properties
// ("Property: NAME=VALUE") and the custom action's result code ("Result: N", 0 or 1603).

using System;
using System.Collections.Generic;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.InteropServices;
using Microsoft.Deployment.WindowsInstaller;

namespace WindowsInstaller
{
    internal static class Program
    {
        const string EntryPrefix = "MovNextSetupCustomAction1!MovNextSetupCustomAction1.CustomActions.";
        const int SessionHandle = 1;
        const int VT_NULL = 1, VT_I4 = 3, VT_LPWSTR = 31;
        const int ERROR_SUCCESS = 0, ERROR_INVALID_FUNCTION = 1, ERROR_INVALID_HANDLE = 6, ERROR_INVALID_PARAMETER = 87;
        const int INSTALLMESSAGE_INFO = 0x04000000;

        static readonly SortedDictionary<string, string> properties = new SortedDictionary<string, string>(StringComparer.Ordinal);
        static readonly Dictionary<int, string[]> records = new Dictionary<int, string[]>();
        static int nextHandle = SessionHandle + 1;

        // Request and response: 4 fields of 2 pointers each, a VARTYPE at +0 and the data at +IntPtr.Size.
        static readonly int fieldSize = 2 * IntPtr.Size;
        // DTF never frees the response buffer: one is kept and reused.
        static readonly IntPtr response = Marshal.AllocHGlobal(4 * fieldSize);
        static IntPtr responseText;
        static Delegate remoteInvoke;

        static int Main(string[] args)
        {
            for (int i = 1; i < args.Length; i++)
            {
                int eq = args[i].IndexOf('=');
                properties[args[i].Substring(0, eq)] = args[i].Substring(eq + 1);
            }

            Assembly dtf = typeof(Session).Assembly;
            Type idType = dtf.GetType("Microsoft.Deployment.WindowsInstaller.RemoteMsiFunctionId", true);
            Type delegateType = dtf.GetType("Microsoft.Deployment.WindowsInstaller.MsiRemoteInvoke", true);
            MethodInfo invokeCustomAction = dtf.GetType("Microsoft.Deployment.WindowsInstaller.CustomActionProxy", true)
                .GetMethod("InvokeCustomAction", BindingFlags.Public | BindingFlags.Static);

            // Mono turns a pointer made from a delegate back into that same delegate, so the delegate
            // must already be of DTF's MsiRemoteInvoke type: a shim with its signature calls Answer.
            var shim = new DynamicMethod("MsiRemoteInvoke", null,
                new[] { idType, typeof(IntPtr), typeof(IntPtr).MakeByRefType() }, typeof(Program).Module, true);
            ILGenerator il = shim.GetILGenerator();
            il.Emit(OpCodes.Ldarg_0);
            il.Emit(OpCodes.Ldarg_1);
            il.Emit(OpCodes.Ldarg_2);
            il.Emit(OpCodes.Call, typeof(Program).GetMethod("Answer", BindingFlags.NonPublic | BindingFlags.Static));
            il.Emit(OpCodes.Ret);
            remoteInvoke = shim.CreateDelegate(delegateType);

            int result = (int)invokeCustomAction.Invoke(null, new object[] {
                SessionHandle, EntryPrefix + args[0], Marshal.GetFunctionPointerForDelegate(remoteInvoke) });

            foreach (var p in properties)
                Console.WriteLine("Property: {0}={1}", p.Key, p.Value);
            Console.WriteLine("Result: {0}", result);
            return result;
        }

        static void Answer(int id, IntPtr request, ref IntPtr resp)
        {
            Marshal.FreeHGlobal(responseText);
            responseText = IntPtr.Zero;
            for (int i = 0; i < 4; i++)
                Marshal.WriteInt32(response, i * fieldSize, VT_NULL);

            int ret;
            string text = null;
            string[] rec;
            switch (id)
            {
                case 0x01: // MsiCloseHandle(h)
                    ret = records.Remove(ReadInt(request, 0)) ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
                    break;
                case 0x02: // MsiCreateRecord(count) -> handle; fields 0..count
                    ret = nextHandle++;
                    records[ret] = new string[ReadInt(request, 0) + 1];
                    break;
                case 0x06: // MsiDoAction(hInstall, action)
                    Console.WriteLine("DoAction: " + ReadString(request, 1));
                    ret = ERROR_SUCCESS;
                    break;
                case 0x11: // MsiGetMode(hInstall, mode): an immediate action is in no mode (not deferred, rollback or commit)
                    ret = 0;
                    break;
                case 0x12: // MsiGetProperty(hInstall, name) -> value, "" when unset
                    properties.TryGetValue(ReadString(request, 1), out text);
                    text = text ?? "";
                    ret = ERROR_SUCCESS;
                    break;
                case 0x16: // MsiProcessMessage(hInstall, type, hRecord)
                    if (!records.TryGetValue(ReadInt(request, 2), out rec))
                        ret = -1;
                    else
                    {
                        int type = ReadInt(request, 1);
                        Console.WriteLine(((type & 0x7F000000) == INSTALLMESSAGE_INFO ? "Log: " : "Message " + type.ToString("x8") + ": ") + rec[0]);
                        ret = 0;
                    }
                    break;
                case 0x19: // MsiRecordGetFieldCount(h)
                    ret = records.TryGetValue(ReadInt(request, 0), out rec) ? rec.Length - 1 : -1;
                    break;
                case 0x1b: // MsiRecordGetString(h, field)
                    ret = RecordField(ReadInt(request, 0), ReadInt(request, 1), out rec);
                    if (ret == ERROR_SUCCESS)
                        text = rec[ReadInt(request, 1)] ?? "";
                    break;
                case 0x20: // MsiRecordSetString(h, field, text)
                    ret = RecordField(ReadInt(request, 0), ReadInt(request, 1), out rec);
                    if (ret == ERROR_SUCCESS)
                        rec[ReadInt(request, 1)] = ReadString(request, 2);
                    break;
                case 0x27: // MsiSetProperty(hInstall, name, value); an empty value removes the property
                    string value = ReadString(request, 2);
                    if (string.IsNullOrEmpty(value))
                        properties.Remove(ReadString(request, 1));
                    else
                        properties[ReadString(request, 1)] = value;
                    ret = ERROR_SUCCESS;
                    break;
                default:
                    Console.WriteLine("Unanswered MSI call 0x" + id.ToString("x2"));
                    ret = ERROR_INVALID_FUNCTION;
                    break;
            }

            Marshal.WriteInt32(response, 0, VT_I4);
            Marshal.WriteInt32(response, IntPtr.Size, ret);
            if (text != null)
            {
                responseText = Marshal.StringToHGlobalUni(text);
                Marshal.WriteInt32(response, fieldSize, VT_LPWSTR);
                Marshal.WriteIntPtr(response, fieldSize + IntPtr.Size, responseText);
            }
            resp = response;
        }

        static int RecordField(int handle, int field, out string[] rec)
        {
            if (!records.TryGetValue(handle, out rec))
                return ERROR_INVALID_HANDLE;
            return field >= 0 && field < rec.Length ? ERROR_SUCCESS : ERROR_INVALID_PARAMETER;
        }

        static int ReadInt(IntPtr request, int field)
        {
            return Marshal.ReadInt32(request, field * fieldSize + IntPtr.Size);
        }

        // DTF frees its request strings after the call: they are copied here.
        static string ReadString(IntPtr request, int field)
        {
            if (Marshal.ReadInt32(request, field * fieldSize) != VT_LPWSTR)
                return null;
            return Marshal.PtrToStringUni(Marshal.ReadIntPtr(request, field * fieldSize + IntPtr.Size));
        }
    }
}
