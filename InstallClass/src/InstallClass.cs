/*
 * Installer whose uninstall step deletes the INI file unless the IgnoreDelete or Backup flag in
 * that file is true, and then runs the base uninstall. DeleteDirectory clears read-only attributes
 * through a directory tree before deleting it recursively.
 */
using System;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.Collections.Generic;
using System.Configuration.Install;

[System.ComponentModel.RunInstallerAttribute(true)]
public class InstallClass : System.Configuration.Install.Installer
{
    public InstallClass()
        : base()
    {
    }
    public override void Uninstall(System.Collections.IDictionary savedState)
    {
        try
        {
            // Both flags come from the file. When a key is absent its default false applies, and
            // the delete is attempted.
            if ((false == IniFile.IgnoreDelete_.value) && (false == IniFile.backup_.value))
            {
                // 2014/09/18 修正 iniファイル削除時に属性が読取専用のファイルに対して
                //                アンインストールができなかったため、削除する前に読取専用の
                //                 設定を解除する
                FileInfo fileInfo = new FileInfo(IniFile.INI_FILE_NAME);
                if ((fileInfo.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                {
                    fileInfo.Attributes = FileAttributes.Normal;
                }
                File.Delete(IniFile.INI_FILE_NAME);
            }
        }
        catch (Exception)
        {
        }
        finally
        {
            // When the file survives, either kept on purpose or after a failed delete, Backup is
            // reset so the next uninstall deletes it unless IgnoreDelete is set.
            if (File.Exists(IniFile.INI_FILE_NAME))
            {
                IniFile.backup_.value = false;
            }
        }

        base.Uninstall(savedState);
    }

    // ディレクトリの中のファイルをすべて読み取り専用を解除し、削除する
    // メソッドの引数にディレクトリの情報を取得する
	public static void DeleteDirectory(DirectoryInfo hDirectoryInfo)
	{
		//ディレクトリの中のファイルの読み取り専用属性をなくす
		foreach (System.IO.FileInfo fi in hDirectoryInfo.GetFiles())
		{
			if ((fi.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
			{
				fi.Attributes = FileAttributes.Normal;
			}
		}
		//フォルダがあった場合はこのメソッドを再実行する
		foreach (System.IO.DirectoryInfo di in hDirectoryInfo.GetDirectories())
		{
			// Each subdirectory is cleared and deleted before its parent's recursive Delete runs.
			DeleteDirectory(di);
		}
		//指定したディレクトリの読み取り専用属性があった場合はそれを解除する
		if ((hDirectoryInfo.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
		{
			// Setting only Directory replaces every attribute, which removes ReadOnly as well as
			// Hidden or System.
			hDirectoryInfo.Attributes = FileAttributes.Directory;
		}
		//指定したディレクトリ(フォルダ)の削除メソッドを呼び出す
		hDirectoryInfo.Delete(true);
	}
}
