# Sourced by test.sh and example.sh from the project's root: installs the Debian packages that are
# missing, starts MariaDB and the SQL Server stand-in when they are not running, and adds the PID of
# what it started to $stop, for the caller to kill when it ends.
packages="mono-complete xvfb unixodbc libsqliteodbc mariadb-server"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
mysqladmin ping >/dev/null 2>&1 || service mariadb start
for host in localhost 127.0.0.1; do
  mysql -e "CREATE DATABASE IF NOT EXISTS libdbtest; CREATE USER IF NOT EXISTS 'libdb'@'$host' IDENTIFIED BY 'libdb'; GRANT ALL ON libdbtest.* TO 'libdb'@'$host'"
done
standin_up() { (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; }
if ! standin_up; then
  dotnet build stubs/SqlServerStandIn -nologo -v q
  mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe &
  stop="$stop $!"
  for i in $(seq 100); do standin_up && break; sleep 0.2; done
fi
