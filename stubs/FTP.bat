#!/bin/sh
# Stand-in for <MS>\FTP.bat, the Windows batch file through which the official output sends by SFTP
# (PuTTY's psftp). The build copies it to DK/FTP.bat; its presence offers "Use FTP.bat" in the
# sending settings. Called as: FTP.bat LOGFILE SERVER "FILE" USER PASSWORD [DIRECTORY], from the base
# folder, like the original it works in its own folder. There is no SFTP server here: it uploads
# FILE with python3's ftplib to the local FTP server on SERVER, port $IDEP_SFTP_PORT (default
# 2121), into DIRECTORY, and writes FTP_SUCCESSFUL to LOGFILE when the upload succeeded.
cd "$(dirname "$0")" || exit 1
log=$(printf %s "$1" | tr '\\' /)
[ -d "$(dirname "$log")" ] || log=$(dirname "$log" | tr 'A-Z' 'a-z')/$(basename "$log")
python3 - "$2" "$(printf %s "$3" | tr '\\' /)" "$4" "$5" "$6" "${IDEP_SFTP_PORT:-2121}" > "$log" 2>&1 <<'PY'
import ftplib, os, sys
server, path, user, password, directory, port = sys.argv[1:7]
ftp = ftplib.FTP()
ftp.connect(server, int(port), timeout=30)
ftp.login(user, password)
if directory:
    ftp.cwd(directory)
with open(path, "rb") as f:
    ftp.storbinary("STOR " + os.path.basename(path), f)
ftp.quit()
print("put", path, "FTP_SUCCESSFUL")
PY
