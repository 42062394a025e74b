<?php
// Settings of the helpdesk web application; the service reads the define lines.
define('DBTYPE', 'sqlsrv');
define('DBHOST', '127.0.0.1');
define('DBPORT', '3306');
define('DBNAME', 'elrorix');
define('DBUSER', 'elrorix');
define('DBPASS', 'elrorix');
define('HTTPURL', 'http://127.0.0.1:8080/');
define('MAILACTIVE', '1');
define('MAIL_SMTPHOST', '127.0.0.1');
define('MAIL_SMTPPORT', '2525');
define('MAIL_SMTPFROM', 'helpdesk@elrorix.test');
define('MAIL2TICKET_ACTIVE', '0');
define('MAIL2TICKET_CHECKINTERVAL', '1');
define('MAIL2TICKET_POP3SRV', '127.0.0.1');
define('MAIL2TICKET_POP3USR', 'support@elrorix.test');
define('MAIL2TICKET_POP3PWD', 'support');
define('MAIL2TICKET_DEFCONTACT', '1');
define('ESCALATIONMAILING', '0');
define('ESCALATIONLEVELS', '0');
?>
