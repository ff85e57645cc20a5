-- Example scripts for the agent's local database. A password "lives" in the file
-- [HostName]-[UserName].txt in the agent's folder: the reset script writes it, the
-- validation script compares it.
INSERT INTO ValidationScripts (ScriptID, ScriptName, Script) VALUES (1, 'Validate Password File',
'$File = Join-Path ''[PasswordstateBinFolderPath]'' (''[HostName]'' + ''-'' + ''[UserName]'' + ''.txt'')
if ((Test-Path $File) -and (Get-Content -Raw $File).Trim() -ceq ''[CurrentPassword]'') { ''Success'' } else { ''The username or password is incorrect for '' + $File }');
INSERT INTO Scripts (ScriptID, ScriptName, Script) VALUES (2, 'Reset Password File',
'Set-Content -Path (Join-Path ''[PasswordstateBinFolderPath]'' (''[HostName]'' + ''-'' + ''[UserName]'' + ''.txt'')) -Value ''[NewPassword]''
''Success''');
INSERT INTO Scripts (ScriptID, ScriptName, Script) VALUES (3, 'Record Dependency Update',
'Add-Content -Path (Join-Path ''[PasswordstateBinFolderPath]'' ''dependencies.log'') -Value (''[DependencyName] on [HostName] now runs as [UserName]'')
''Success''');
