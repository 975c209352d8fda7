# Sourced by the scripts beside it that run a command where only their stand-in's ports are listed, once they run
# in a mount namespace of their own (unshare -m): mounts an empty /dev that holds only the usual nodes, a private
# pseudo-terminal instance and shared memory. The script then links its stand-in's pty into it.
mount -t tmpfs tmpfs /dev
mknod -m 666 /dev/null c 1 3; mknod -m 666 /dev/zero c 1 5; mknod -m 666 /dev/urandom c 1 9; mknod -m 666 /dev/random c 1 8
mkdir /dev/pts /dev/shm
mount -t devpts -o newinstance,ptmxmode=0666 devpts /dev/pts
mount -t tmpfs tmpfs /dev/shm
ln -s pts/ptmx /dev/ptmx; ln -s /proc/self/fd /dev/fd
