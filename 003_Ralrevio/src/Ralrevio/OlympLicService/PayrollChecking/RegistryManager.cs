/*
 * Reads and writes values under HKEY_LOCAL_MACHINE through one cached root key and one cached
 * current key. Each public call first runs SetRootKey to open or create the root, then
 * OpenKeyAsCurrent to open a subkey of that root. Asking again for the same name in the same write
 * mode reuses the open handle and the value names recorded when it was opened. Keys that get
 * created receive an ACL from SetKeyProtection, and Dispose closes the current key and then the
 * root. Failures while opening keys are swallowed and show up as false, null, empty results or
 * skipped writes.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Ralrevio.OlympLicService.PayrollChecking
{
    internal class RegistryManager : IDisposable
    {
        string _rootKeyName;
        RegistryKey _rootKey;
        string _currentKeyName;
        bool _currentKeyOpenedForWrite;
        RegistryKey _currentKey;
        /// <summary>
        /// Names of the values in the current key, recorded when it was opened and extended by
        /// UpdateValueCore; the no-overwrite check and ReadAllValues rely on this list.
        /// </summary>
        List<string> _currentKeyValueNames;
        /// <summary>
        /// Sets the ACL given to keys this instance creates: true locks them to LocalSystem, false
        /// grants Everyone full control.
        /// </summary>
        bool _setProtection;

        /// <summary>
        /// Opens nothing; the root and current keys are opened on first use.
        /// </summary>
        public RegistryManager(string rootKey, bool setProtection)
        {
            _rootKey = null;
            _rootKeyName = rootKey;
            _currentKey = null;
            _currentKeyOpenedForWrite = false;
            _currentKeyName = string.Empty;
            _currentKeyValueNames = new List<string>();
            _setProtection = setProtection;
        }

        /// <summary>
        /// Defaults to protected keys.
        /// </summary>
        public RegistryManager(string rootKey)
            : this(rootKey, true)
        { }

        #region IDisposable Members

        public void Dispose()
        {
            CloseCurrentKey();
            if (_rootKey != null)
                _rootKey.Close();
        }

        #endregion

        /// <summary>
        /// Closes any open root handle and at once opens or creates the root under the new name.
        /// </summary>
        public void SetRootKey(string rootKeyname)
        {
            _rootKeyName = rootKeyname;
            if (_rootKey != null)
                _rootKey.Close();
            _rootKey = null;
            SetRootKey();
        }

        /// <summary>
        /// Opens the root only when none is open. It borrows OpenKeyAsCurrent with LocalMachine as
        /// the parent and write plus create, then moves the handle from the current slot into
        /// _rootKey. On an exception _rootKey stays null, so every later OpenKeyAsCurrent call
        /// returns false.
        /// </summary>
        void SetRootKey()
        {
            if (_rootKey == null)
            {
                try
                {
                    if (OpenKeyAsCurrent(Registry.LocalMachine, _rootKeyName, true, true))
                    {
                        _rootKey = _currentKey;
                        _currentKey = null;
                        _currentKeyName = string.Empty;
                    }
                }
                catch
                { }
            }
        }

        /// <summary>
        /// Returns false for a null parent or an empty name. Example: opening "A" for write twice
        /// returns true the second time without reopening, while then opening "A" for read closes
        /// the key and opens it again.
        /// </summary>
        bool OpenKeyAsCurrent(RegistryKey rootKey, string keyName, bool toWrite, bool create)
        {
            if ((rootKey == null) || string.IsNullOrEmpty(keyName))
                return false;

            // The reuse test compares only the name and write mode.
            if (!string.IsNullOrEmpty(_currentKeyName) &&
                (_currentKeyName == keyName) &&
                (toWrite == _currentKeyOpenedForWrite))
                return true;

            // Closing first clears the single current slot and its value-name list before a new
            // key fills them.
            CloseCurrentKey();
            try
            {
                RegistryKey key = rootKey.OpenSubKey(keyName, toWrite);
                // The key is created only when opening it returned null; the ACL is applied only
                // to newly created keys, and existing keys keep their own.
                if ((key == null) && create)
                {
                    key = rootKey.CreateSubKey(keyName);
                    if (key != null)
                        SetKeyProtection(key);
                }
                if (key != null)
                {
                    _currentKey = key;
                    _currentKeyName = keyName;
                    // The list was cleared by CloseCurrentKey, so it now holds only this key's
                    // names.
                    _currentKeyValueNames.AddRange(key.GetValueNames());
                    _currentKeyOpenedForWrite = toWrite;
                }
                return key != null;
            }
            catch
            {
                // Any exception, such as denied access or a protection failure, is reported as
                // false and leaves no current key.
                return false;
            }
        }

        /// <summary>
        /// Does nothing when no key is open; clearing the name keeps the next OpenKeyAsCurrent from
        /// matching a closed key.
        /// </summary>
        public void CloseCurrentKey()
        {
            if (_currentKey != null)
            {
                _currentKeyName = string.Empty;
                _currentKeyValueNames.Clear();
                _currentKey.Close();
                _currentKey = null;
                _currentKeyOpenedForWrite = false;
            }
        }

        /// <summary>
        /// Builds a fresh ACL with one full-control allow rule. When protected, the owner becomes
        /// LocalSystem, and SetAccessRuleProtection(true, false) blocks inherited rules and drops
        /// them, so only the LocalSystem rule is left. When not protected, an Everyone rule is
        /// added and inheritance is kept.
        /// </summary>
        void SetKeyProtection(RegistryKey key)
        {
            RegistrySecurity security = new RegistrySecurity();
            SecurityIdentifier securityIdentifier = new SecurityIdentifier((_setProtection ? WellKnownSidType.LocalSystemSid : WellKnownSidType.WorldSid), null);
            // The rule applies to the key itself and does not propagate to subkeys.
            RegistryAccessRule accessRule = new RegistryAccessRule(securityIdentifier, RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow);
            security.AddAccessRule(accessRule);
            if (_setProtection)
            {
                security.SetOwner(securityIdentifier);
                security.SetAccessRuleProtection(true, false);
            }
            // Only PlatformNotSupportedException is ignored; other exceptions reach
            // OpenKeyAsCurrent's catch.
            try
            {
                key.SetAccessControl(security);
            }
            catch (PlatformNotSupportedException)
            { }
        }

        /// <summary>
        /// The key is not created, so a missing key means nothing happens; an error from deleting,
        /// such as a missing value, is swallowed.
        /// </summary>
        public void DeleteValue(string key, string value)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, key, true, false))
            {
                try
                {
                    _currentKey?.DeleteValue(value);
                }
                catch (Exception)
                { }
            }
        }

        /// <summary>
        /// Writes only when overWrite is set or the name is not yet known. Example: with known
        /// names {"A"} and overWrite false, "A" is skipped while "B" is written and recorded. For T
        /// = object the kind is Unknown, which SetValue resolves from the value's runtime type.
        /// </summary>
        void UpdateValueCore<T>(string valueName, T value, bool overWrite)
        {
            if (_currentKey != null)
            {
                if (overWrite || !_currentKeyValueNames.Contains(valueName))
                {
                    RegistryValueKind valueKind = GetRegistryValueKind(typeof(T));
                    _currentKey.SetValue(valueName, value, valueKind);
                    if (!_currentKeyValueNames.Contains(valueName))
                        _currentKeyValueNames.Add(valueName);
                }
            }
        }

        /// <summary>
        /// Creates the key if it is missing; Flush pushes the change out to the registry store.
        /// </summary>
        public void UpdateValue(string keyName, string valueName, object value, bool overWrite)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, true, true))
            {
                UpdateValueCore<object>(valueName, value, overWrite);
                _currentKey.Flush();
            }
        }

        /// <summary>
        /// The generic form lets string and byte[] be stored as String and Binary values.
        /// </summary>
        public void UpdateValue<T>(string keyName, string valueName, T value, bool overWrite)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, true, true))
            {
                UpdateValueCore<T>(valueName, value, overWrite);
                _currentKey.Flush();
            }
        }

        /// <summary>
        /// Opens the key once and flushes once for the whole batch, applying each item's own
        /// OverWrite flag.
        /// </summary>
        public void UpdateValues(string keyName, IEnumerable<RegistryValue<object>> values)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, true, true))
            {
                foreach (RegistryValue<object> value in values)
                    UpdateValueCore<object>(value.ValueName, value.Value, value.OverWrite);
                _currentKey.Flush();
            }
        }

        public void UpdateValues<T>(string keyName, IEnumerable<RegistryValue<T>> values)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, true, true))
            {
                foreach (RegistryValue<T> value in values)
                    UpdateValueCore<T>(value.ValueName, value.Value, value.OverWrite);
                _currentKey.Flush();
            }
        }

        /// <summary>
        /// Opens the key for write without creating it; a missing root, key or value gives null.
        /// </summary>
        public object ReadValue(string keyName, string valueName)
        {
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, true, false))
                return _currentKey.GetValue(valueName);
            return null;
        }

        /// <summary>
        /// A stored value of another type gives default(T); for example, an int read as string
        /// returns null.
        /// </summary>
        public T ReadValue<T>(string keyName, string valueName)
        {
            object value = ReadValue(keyName, valueName);
            if (value != null && value is T)
                return (T)value;
            else
                return default(T);
        }

        /// <summary>
        /// Opens the key read-only, so a key left open for write is closed and reopened. Values are
        /// listed in the order of the recorded names; a missing key gives an empty list, and
        /// OverWrite stays false.
        /// </summary>
        public IEnumerable<RegistryValue<object>> ReadAllValues(string keyName)
        {
            List<RegistryValue<object>> result = new List<RegistryValue<object>>();
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, false, false))
            {
                foreach (string name in _currentKeyValueNames)
                    result.Add(new RegistryValue<object>
                    {
                        ValueName = name,
                        Value = _currentKey.GetValue(name)
                    });
            }
            return result;
        }

        /// <summary>
        /// Keeps only non-null values of type T; the filtering runs when the result is enumerated.
        /// </summary>
        public IEnumerable<RegistryValue<T>> ReadAllValues<T>(string keyName)
        {
            return ReadAllValues(keyName).
                Where(x => (x.Value != null) && (x.Value is T)).
                Select(x => new RegistryValue<T>
                {
                    ValueName = x.ValueName,
                    Value = (T)x.Value
                });
        }

        /// <summary>
        /// Maps each direct subkey to its values, one level deep only. Example: key "K" with
        /// subkeys "X" and "Y" reads "K\X" and "K\Y". The subkey names are taken before the loop
        /// reopens the current key.
        /// </summary>
        public Dictionary<string, IEnumerable<RegistryValue<T>>> ReadAllValuesFromRegistry<T>(string keyName)
        {
            Dictionary<string, IEnumerable<RegistryValue<T>>> result = new Dictionary<string, IEnumerable<RegistryValue<T>>>();
            SetRootKey();
            if (OpenKeyAsCurrent(_rootKey, keyName, false, false))
            {
                foreach (string subKeyName in _currentKey.GetSubKeyNames())
                    result.Add(subKeyName, ReadAllValues<T>(string.Format("{0}\\{1}", keyName, subKeyName)));
            }
            return result;
        }

        /// <summary>
        /// Only string and byte[] get a fixed kind; every other type is left to SetValue to infer.
        /// </summary>
        RegistryValueKind GetRegistryValueKind(Type type)
        {
            if (type == typeof(string))
                return RegistryValueKind.String;
            else if (type == typeof(byte[]))
                return RegistryValueKind.Binary;
            else
                return RegistryValueKind.Unknown;
        }

        /// <summary>
        /// ValueName defaults to the empty string, which refers to a key's default value. OverWrite
        /// is read only by the UpdateValues methods.
        /// </summary>
        public class RegistryValue<T>
        {
            public RegistryValue() { }

            public string ValueName
            {
                get;
                set;
            } = string.Empty;

            public T Value
            {
                get;
                set;
            }

            public bool OverWrite
            {
                get;
                set;
            }

        }
    }
}
