# Registry keys the program reads with GetSetting, seeded by scripts/prepare.sh: reg APP SECTION KEY VALUE
# FTP host of the day-end upload: the local vsftpd (scripts/vsftpd.conf)
reg BKSENDBHQ FTP FtpHostIP "127.0.0.1:2121"
reg BKSENDBHQ FTP FtpUserName ap7ftp
reg BKSENDBHQ FTP FtpPassword ap7ftp
reg BKSENDBHQ FTP SendDir upload
reg BKSENDBHQ FTP GetDir download
reg BK3 BKSendBHQ chkPassiveMode Y
reg BK3 BKSendBHQ chkAutoSilentSend Y
reg SYS ID UserID admin
# Slip printers (fmQryOrder, frmTM88): order slips as ESC/POS to the receipt printer stand-in,
# kitchen lists through the VSPrinter stand-in into run/print
reg AP7 KP OrderPrinter ORDER1
reg AP7 KP PrintOrderESC Y
reg AP7 KP OK_Printer KITCHEN1
